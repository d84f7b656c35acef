function setLines(deviceReference, first, last, state) {
    for (var i = first; i <= last; i++) {
        Hardware.WriteLine(deviceReference, i, state);
    }
}
setLines(Context.DeviceReference, 1, 4, HardwareLineStateEnum.Set);
