Debug.WriteLine(Math.Max(3, 9).toString());
