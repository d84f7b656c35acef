// Runs once after the service has started: this sets line 21 of the first virtual network device.
Hardware.WriteLine(300, 21, HardwareLineStateEnum.Set);
