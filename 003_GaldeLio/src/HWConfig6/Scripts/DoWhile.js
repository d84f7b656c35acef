var i = 1;
do {
    Hardware.WriteLine(Context.DeviceReference, i, HardwareLineStateEnum.Clear);
    i++;
} while (i <= 4);
