/*
 * Turns a DLL request packet into a call on the shared adapter. run validates the command type and
 * packet length, then copies the bytes onto DllCommandStruct, which nests the bank host connection
 * settings. It rebuilds those settings as a BankHost object one setter at a time and forwards the
 * terminal id, host, transaction id and flags. getResponse returns a fixed reply that does not
 * depend on the outcome of the call.
 */
using System;
using MPos.ConnectionLayer;
using System.Runtime.InteropServices;

namespace MPosServer.Gateway
{
    public class DllCommand : Command
    {
        /// <summary>
        /// Held inline. Each string is a fixed-size character buffer of its SizeConst, so the
        /// struct size is fixed, and with it the minimum packet length.
        /// </summary>
        [Serializable]
        public struct BankHostStruct
        {
            public int hostConnectionType;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 16)]
            public string ipAddress;
            public int tcpPort;
            public int hostTransportProtocol;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 6)]
            public string gtId;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 65)]
            public string gprsAPN;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 16)]
            public string gprsUserName;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 9)]
            public string gprsPassword;
            public int tlsCertificateId;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 11)]
            public string personalizationId;
            public int gtIndex;
            /// <summary>
            /// A bool field marshals as a four-byte value by default, so this takes four bytes in
            /// the packet layout, not one.
            /// </summary>
            public bool ignoreConnectionParameters;
        }

        [Serializable]
        public struct DllCommandStruct
        {
            /// <summary>
            /// The header comes first, so the packet bytes are read from offset zero with the
            /// command header included.
            /// </summary>
            public CommandStruct commandBase;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 9)]
            public string terminalId;
            public BankHostStruct bankHost;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 64)]
            public string idtrx;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 5)]
            public string tidFlags;
        }
                        
        [Serializable]
        public struct DllCommandResponse
        {
            public ResponseStruct response;
            public int result;
        }
        public override bool run(ref Command.CommandStruct commandBase, byte[] command)
        {  
            if (commandBase.type != CommandType.MOBILEPOSADAPERCOMMANDTYPE_DLL)
            {
                return false;
            }

            // Shorter packets are refused, so PtrToStructure never reads past the end of the
            // array.
            if (command == null || command.Length < Marshal.SizeOf(typeof(DllCommandStruct)))
            {
                return false;
            }

            // The pin lasts only for the copy; the resulting struct does not depend on the array,
            // so the handle is freed at once.
            GCHandle handle = GCHandle.Alloc(command, GCHandleType.Pinned);
            DllCommandStruct dllCommand = (DllCommandStruct)Marshal.PtrToStructure(handle.AddrOfPinnedObject(), typeof(DllCommandStruct));
            handle.Free();
            
            BankHost bankHost = new BankHost();
            // Casting an int to an enum keeps any value, so codes outside the declared members
            // reach BankHost unchanged.
            bankHost.setConnectionType((HostConnectionType)dllCommand.bankHost.hostConnectionType);
            bankHost.setIpAddress(dllCommand.bankHost.ipAddress);
            bankHost.setTcpPort(dllCommand.bankHost.tcpPort);
            bankHost.setTransportProtocol((HostTransportProtocol)dllCommand.bankHost.hostTransportProtocol);
            bankHost.setGtId(dllCommand.bankHost.gtId);
            bankHost.setGprsAPN(dllCommand.bankHost.gprsAPN);
            bankHost.setGprsUserName(dllCommand.bankHost.gprsUserName);
            bankHost.setGprsPassword(dllCommand.bankHost.gprsPassword);
            bankHost.setTlsCertificateId(dllCommand.bankHost.tlsCertificateId);
            bankHost.setPersonalizationId(dllCommand.bankHost.personalizationId);
            bankHost.setIgnoreConnectionParameters(dllCommand.bankHost.ignoreConnectionParameters);
            bankHost.setGtIndex(dllCommand.bankHost.gtIndex);
            
            MPos.ConnectionLayer.MobilePosAdapter.getInstance().dll(dllCommand.terminalId, bankHost, dllCommand.idtrx,dllCommand.tidFlags);

            return true;
        }

        public override byte[] getResponse()
        {
            DllCommandResponse dllCommandResponse = new DllCommandResponse();

            dllCommandResponse.response.type = 0;
            dllCommandResponse.result = 1;

            return getBytes(dllCommandResponse);
        }
    }
}
