if (Hardware.ReadLine(300, 1) == HardwareLineStateEnum.Set) {
    Hardware.PulseLine(300, 17, 0.5);
}
