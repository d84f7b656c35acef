var n = Convert.ToInt32("42");
Debug.WriteLine(Convert.ToString(n + 1));
