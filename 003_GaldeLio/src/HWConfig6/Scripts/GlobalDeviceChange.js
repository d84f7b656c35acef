// Runs whenever any line changes: this copies line 1 of each device to its line 10.
if (Context.LineNumber == 1) {
    Hardware.WriteLine(Context.DeviceReference, 10, Context.State);
}
