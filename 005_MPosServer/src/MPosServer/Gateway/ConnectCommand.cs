using System;
using System.Configuration;
using System.Runtime.InteropServices;
using MPos.ConnectionLayer;

namespace MPosServer.Gateway
{
    /// <summary>
    /// Connects the adapter to a terminal. Device type 0 is the built-in stub; any other value is
    /// the terminal on the link Program set up from App.config.
    /// </summary>
    public class ConnectCommand : Command
    {
        [Serializable]
        public struct ConnectCommandStruct
        {
            public CommandStruct commandBase;
            public int deviceType;
        }

        [Serializable]
        public struct ConnectResponse
        {
            public ResponseStruct response;
            public int result;
        }

        private bool result;

        public override bool run(ref CommandStruct commandBase, byte[] command)
        {
            if (commandBase.type != MPosServer.Gateway.CommandType.MOBILEPOSADAPERCOMMANDTYPE_CONNECT)
            {
                return false;
            }

            if (command == null || command.Length < Marshal.SizeOf(typeof(ConnectCommandStruct)))
            {
                return false;
            }

            ConnectCommandStruct connectCommand = fromBytes<ConnectCommandStruct>(command);

            DeviceIdentifier deviceIdentifier;
            if (connectCommand.deviceType == (int)DeviceType.DEVICE_TYPE_STUB)
            {
                deviceIdentifier = new StubDeviceIdentifier();
            }
            else
            {
                // The identifier only names the link; MessageDispatcher talks over the stream
                // server Program chose from the same keys.
                string port = ConfigurationManager.AppSettings["Port"];
                if ("ethernet".Equals(port))
                {
                    deviceIdentifier = new JalreraD200DeviceIdentifier(ConfigurationManager.AppSettings["EthernetIp"],
                        int.Parse(ConfigurationManager.AppSettings["EthernetPort"]));
                }
                else
                {
                    deviceIdentifier = new JalreraD200DeviceIdentifier(port);
                }
            }

            this.result = MPos.ConnectionLayer.MobilePosAdapter.getInstance().connectPos(deviceIdentifier);
            return true;
        }

        /// <summary>
        /// 1 when the connection was started, 0 otherwise; the outcome arrives later as a status
        /// change event.
        /// </summary>
        public override byte[] getResponse()
        {
            ConnectResponse connectResponse = new ConnectResponse();
            connectResponse.response.type = 0;
            connectResponse.result = (this.result ? 1 : 0);
            return getBytes(connectResponse);
        }
    }
}
