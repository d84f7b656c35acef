switch (Context.LineNumber) {
    case 1:
        Hardware.WriteLine(Context.DeviceReference, 10, Context.State);
        break;
    default:
        break;
}
