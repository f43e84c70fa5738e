/*
 * Kinds of communication channel: USB, serial, Bluetooth and TCP/IP, numbered from 0.
 */
using MPos.ConnectionLayer;

namespace MobilePosAdapterServer
{
    public enum CommDeviceType
    {
        USB,

        SERIAL,

        BLUETOOTH,

        TCPIP
    }
}
