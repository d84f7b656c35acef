var now = DateTime.Now;
Debug.WriteLine("The time is " + now.ToString("HH:mm:ss"));
