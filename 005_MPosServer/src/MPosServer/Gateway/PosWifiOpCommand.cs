/*
 * Decodes a POS Wi-Fi operation request and forwards it to the shared adapter. run validates the
 * command type and length, then copies the packet onto PosWifiOpCommandStruct, whose Wi-Fi
 * settings are nested inline. It rebuilds those settings as a PosWifiAPconn through its setters
 * and passes them along with the operation option. getResponse returns a fixed reply that does not
 * reflect the outcome.
 */
using System;
using System.Runtime.InteropServices;
using MobilePosAdapter;

namespace MPosServer.Gateway
{
    public class PosWifiOpCommand : Command
    {
        [Serializable]
        public struct PosWifiOpCommandStruct
        {
            public CommandStruct commandBase;
            public int opOption;
            /// <summary>
            /// Embedded by value, not by reference, so its bytes follow opOption directly in the
            /// packet.
            /// </summary>
            public PosWifiAPconnStruct posWifiAPconnStruct;
        }

        /// <summary>
        /// Each text field is a 20-character inline buffer, and the connection option integer sits
        /// between the password and the static IP. The field order here is therefore the packet
        /// layout.
        /// </summary>
        [Serializable]
        public struct PosWifiAPconnStruct
        {
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 20)]
            public String wifiSSID;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 20)]
            public String wifiPwd;
            public int wifiConnOpt;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 20)]
            public String wifiStaticIp;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 20)]
            public String wifiGtw;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 20)]
            public String wifiGtwBkp;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 20)]
            public String wifiSubnetMask;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 20)]
            public String wifiPrimaryDNS;
        }

        [Serializable]
        public struct PosWifiOpResponse
        {
            public ResponseStruct response;
            public int result;
        }
        public override bool run(ref Command.CommandStruct commandBase, byte[] command)
        {
            if (commandBase.type != CommandType.MOBILEPOSADAPERCOMMANDTYPE_POSWIFIOPREQ)
            {
                return false;
            }

            // The minimum length covers the header and the whole nested Wi-Fi block.
            if (command == null || command.Length < Marshal.SizeOf(typeof(PosWifiOpCommandStruct)))
            {
                return false;
            }

            GCHandle handle = GCHandle.Alloc(command, GCHandleType.Pinned);
            PosWifiOpCommandStruct posWifiOpCommand = (PosWifiOpCommandStruct)Marshal.PtrToStructure(handle.AddrOfPinnedObject(), typeof(PosWifiOpCommandStruct));
            handle.Free();

            PosWifiAPconn posWifiAPconn = new PosWifiAPconn();
            
            // All eight nested fields are copied. The operation option is not part of this object
            // and travels separately.
            posWifiAPconn.setWifiConnOpt(posWifiOpCommand.posWifiAPconnStruct.wifiConnOpt);
            posWifiAPconn.setWifiGtw(posWifiOpCommand.posWifiAPconnStruct.wifiGtw);
            posWifiAPconn.setWifiGtwBkp(posWifiOpCommand.posWifiAPconnStruct.wifiGtwBkp);
            posWifiAPconn.setWifiPrimaryDNS(posWifiOpCommand.posWifiAPconnStruct.wifiPrimaryDNS);
            posWifiAPconn.setWifiPwd(posWifiOpCommand.posWifiAPconnStruct.wifiPwd);
            posWifiAPconn.setWifiSSID(posWifiOpCommand.posWifiAPconnStruct.wifiSSID);
            posWifiAPconn.setWifiStaticIp(posWifiOpCommand.posWifiAPconnStruct.wifiStaticIp);
            posWifiAPconn.setWifiSubnetMask(posWifiOpCommand.posWifiAPconnStruct.wifiSubnetMask);
                        
            // The outcome of the adapter call is not checked; run returns true once the call
            // completes.
            MPos.ConnectionLayer.MobilePosAdapter.getInstance().posWifiOpReq(posWifiOpCommand.opOption, posWifiAPconn);
            
            return true;
        }

        public override byte[] getResponse()
        {
            PosWifiOpResponse posWifiOpResponse = new PosWifiOpResponse();

            posWifiOpResponse.response.type = 0;
            posWifiOpResponse.result = 1;

            return getBytes(posWifiOpResponse);
        }
    }
}
