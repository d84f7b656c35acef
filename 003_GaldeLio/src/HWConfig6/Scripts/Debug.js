Debug.WriteLine("This text goes to the service log.");
