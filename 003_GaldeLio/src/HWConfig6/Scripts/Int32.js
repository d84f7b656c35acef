var n = Int32.Parse("7");
Debug.WriteLine(Int32.MaxValue.toString());
