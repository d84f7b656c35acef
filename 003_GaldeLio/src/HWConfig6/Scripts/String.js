var text = String.Format("Line {0} changed", Context.LineNumber);
Debug.WriteLine(text.toUpperCase());
