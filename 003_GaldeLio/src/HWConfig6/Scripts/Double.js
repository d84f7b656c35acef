var d = Double.Parse("2.5");
Debug.WriteLine((d * 2).toString());
