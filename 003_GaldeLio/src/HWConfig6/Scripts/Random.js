var line = Random.Next(1, 5);
Hardware.WriteLine(Context.DeviceReference, line, HardwareLineStateEnum.Set);
