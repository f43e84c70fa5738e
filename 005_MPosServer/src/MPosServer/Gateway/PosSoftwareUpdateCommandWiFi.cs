/*
 * Starts a software update that the POS fetches from a TMS host. run checks the header type and
 * length, then marshals the request into a struct with a nested TmsHostStruct. That nested struct
 * carries the port, connection option, TLS certificate option and IP address, which run copies
 * into a TmsHost and hands to the adapter with the message and update option. getResponse always
 * answers type 0 and result 1, whatever the update outcome.
 */
using System;
using System.Runtime.InteropServices;
using MPos.ConnectionLayer;
namespace MPosServer.Gateway
{
    class PosSoftwareUpdateCommandWiFi : Command
    {

        [Serializable]
        public struct TmsHostStruct
        {
            public System.Int32 tmsIpPort;
            public Int32 tmsConnOpt;
            public Int32 tmsTlsCert;
            /// <summary>
            /// The 16-character block leaves 15 characters, enough for a dotted IPv4 address such
            /// as 255.255.255.255.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 16)]
            public string tmsIpAddress;
        }

        [Serializable]
        public struct PosSoftwareUpdateCommandStructWiFi
        {
            public Command.CommandStruct commandBase;
            /// <summary>
            /// The message holds up to 15 characters, fewer than the 28 of the PDM variant.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 16)]
            public string msgToShow;
            public uint updateOpt;
            public TmsHostStruct tmsHostStruct;
        }

        [Serializable]
        public struct PosSoftwareUpdateCommandResponse
        {
            public Command.ResponseStruct response;
            public Int32 result;
        }

        public override bool run(ref Command.CommandStruct commandBase, byte[] command)
        {
            if (commandBase.type != CommandType.MOBILEPOSADAPERCOMMANDTYPE_POSSOFTWAREUPDATEREQ)
                return false;

            // Null or short buffers are declined before pinning, because the marshaler reads
            // Marshal.SizeOf bytes.
            if (command == null || command.Length < Marshal.SizeOf(typeof(PosSoftwareUpdateCommandStructWiFi)))
                return false;

            GCHandle handle = GCHandle.Alloc(command, GCHandleType.Pinned);

            PosSoftwareUpdateCommandStructWiFi cs = (PosSoftwareUpdateCommandStructWiFi)Marshal.PtrToStructure(
                                            handle.AddrOfPinnedObject(), typeof(PosSoftwareUpdateCommandStructWiFi));
            handle.Free();

            // Values are mapped field by field through setters, so a new TmsHostStruct field
            // reaches the adapter only if a setter call is added here.
            TmsHost tms = new TmsHost();
            tms.setTmsConnOpt(cs.tmsHostStruct.tmsConnOpt);
            tms.setTmsIpAddress(cs.tmsHostStruct.tmsIpAddress);
            tms.setTmsIpPort(cs.tmsHostStruct.tmsIpPort);
            tms.setTmsTlsCert(cs.tmsHostStruct.tmsTlsCert);

            MPos.ConnectionLayer.MobilePosAdapter.getInstance().posSoftwareUpdateReq(cs.msgToShow, cs.updateOpt, tms);
            return true;
        }

        public override byte[] getResponse()
        {
            PosSoftwareUpdateCommandResponse response = new PosSoftwareUpdateCommandResponse();
            response.response.type = 0;
            response.result = 1;
            return getBytes(response);        
        }
    }
}
