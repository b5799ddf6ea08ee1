/* Stand-in for Wap4UsbPower.dll, the WAP4 handheld's switch for the power of its expansion USB
 * port, which supplies a USB reader such as the AIR300. There is no port behind it: it keeps the
 * one power state that RFIDReader switches and reads. */
static int power;

int ExpansionUSBEnablePower(int enable)
{
    power = enable != 0;
    return 1;
}

int ExpansionUSBGetPowerState(void)
{
    return power;
}
