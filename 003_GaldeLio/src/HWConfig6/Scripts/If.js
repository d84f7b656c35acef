if (Context.State == HardwareLineStateEnum.Set) {
    Debug.WriteLine("Line " + Context.LineNumber + " is set");
} else {
    Debug.WriteLine("Line " + Context.LineNumber + " is clear");
}
