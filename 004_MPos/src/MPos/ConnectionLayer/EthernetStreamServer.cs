/*
 * A Wlan subclass whose initializeAnnotations registers BluetoothDataReceivedAttribute and
 * BluetoothConnectionDroppedAttribute as its data-received and connection-dropped attribute types.
 */
namespace MPos.ConnectionLayer
{
    public class EthernetStreamServer : Wlan
    {
        public override void initializeAnnotations()
        {
            dataReceivedAnnotationType = typeof(BluetoothDataReceivedAttribute);
            connectionDroppedAnnotationType = typeof(BluetoothConnectionDroppedAttribute);
        }
    }
}
