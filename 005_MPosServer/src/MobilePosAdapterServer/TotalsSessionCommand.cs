/*
 * Starts a totals session on the adapter. run checks the header type and that the block covers
 * TotalsSessionCommandStruct, then copies the bytes into that struct. It passes terminalId and
 * optype to totalsSession, and getResponse returns a fixed acknowledgement.
 */
using System;
using System.Runtime.InteropServices;
using MPos.ConnectionLayer;
using MPosServer.Gateway;

namespace MobilePosAdapterServer
{
    class TotalsSessionCommand : Command
    {

        public override byte[]  getResponse()
        {
            TotalsSessionResult response = new TotalsSessionResult();
            response.response.type = 0;
            response.result = 1;
            return getBytes(response);
        }

        public override bool  run(ref CommandStruct commandBase, byte[] command)
        {
            if (commandBase.type != CommandType.MOBILEPOSADAPERCOMMANDTYPE_TOTALS_SESSION)
            {
                return false;
            }

            // A block shorter than the header plus the 9-character id and optype returns false.
            if (command == null || command.Length < Marshal.SizeOf(typeof(TotalsSessionCommandStruct)))
            {
                return false;
            }

            // The array is pinned only while PtrToStructure copies the bytes, and the handle is
            // freed right after.
            GCHandle gchCommand = GCHandle.Alloc(command, GCHandleType.Pinned);
            TotalsSessionCommandStruct totalsInputBuffer = (TotalsSessionCommandStruct)Marshal.PtrToStructure(gchCommand.AddrOfPinnedObject(), typeof(TotalsSessionCommandStruct));
            gchCommand.Free();
            
            MPos.ConnectionLayer.MobilePosAdapter.getInstance().totalsSession(
                 totalsInputBuffer.terminalId,
                 totalsInputBuffer.optype
                 );

            return true;
        }

        [Serializable]
        public struct TotalsSessionCommandStruct
        {
            public CommandStruct commandBase;

            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 9)]
            public String terminalId;

            public int optype;
        }

        [Serializable]
        public struct TotalsSessionResult
        {
            public ResponseStruct response;
            public int result;
        }
    }
}
