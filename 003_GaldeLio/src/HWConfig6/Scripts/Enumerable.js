var numbers = Enumerable.Range(1, 5);
Debug.WriteLine("Sum: " + Enumerable.Sum(numbers));
