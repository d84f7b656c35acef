var t = TimeSpan.FromSeconds(90);
Debug.WriteLine(t.ToString());
