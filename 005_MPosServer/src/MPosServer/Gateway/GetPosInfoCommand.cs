/*
 * run fetches the PosInfo object from the MobilePosAdapter singleton. getResponse flattens it into
 * GetPosInfoResponse: four fixed-width strings, a count, and an array of exactly five
 * TidInfoStruct slots. Entries of the tid list beyond the fifth are dropped and unused slots stay
 * zeroed, so readers must use numTids rather than the array length.
 */
using System;
using System.Runtime.InteropServices;
using MPos.ConnectionLayer;

namespace MPosServer.Gateway
{
    /// <summary>
    /// Returns the terminal information read at connection, with up to five terminal ids (GT0 to
    /// GT4). Before any terminal information exists the reply is all zeros.
    /// </summary>
    public class GetPosInfoCommand : Command
    {
        /// <summary>
        /// Used both for SizeConst of the tids array and for the array getResponse allocates, so
        /// the two always agree.
        /// </summary>
        private const int POS_MAX_TIDS_NUMBER = 5;

        [Serializable]
        public struct TidInfoStruct
        {
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 9)]
            public String tid;
            public int posStatusCode;
            public int originalIndex;
            /// <summary>
            /// long takes 8 bytes, so with sequential layout the marshaller may insert padding
            /// before it to align it.
            /// </summary>
            public long tidAbilitations;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 4)]
            public String currency;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 4)]
            public String countrycode;
        }

        [Serializable]
        public struct GetPosInfoResponse
        {
            public ResponseStruct response;

            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 33)]
            public String softwareRelease;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 33)]
            public String productCode;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 33)]
            public String productRelease;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 33)]
            public String matricola;

            public int numTids;
            /// <summary>
            /// getResponse always allocates this array with POS_MAX_TIDS_NUMBER elements, so its
            /// length matches this SizeConst.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = POS_MAX_TIDS_NUMBER)]
            public TidInfoStruct[] tids;
        }

        private PosInfo posInfo;

        public override bool run(ref CommandStruct commandBase, byte[] command)
        {
            if (commandBase.type != MPosServer.Gateway.CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETPOSINFO)
            {
                return false;
            }
            this.posInfo = MPos.ConnectionLayer.MobilePosAdapter.getInstance().getPosInfo();
            return true;
        }

        public override byte[] getResponse()
        {
            GetPosInfoResponse posInfoResponse = new GetPosInfoResponse();
            posInfoResponse.response.type = 0;
            // Allocated before the null check, so the tids array exists at its full size even when
            // posInfo is null.
            posInfoResponse.tids = new TidInfoStruct[POS_MAX_TIDS_NUMBER];
            if (this.posInfo != null)
            {
                posInfoResponse.softwareRelease = this.posInfo.getSoftwareRelease();
                posInfoResponse.productCode = this.posInfo.getProductCode();
                posInfoResponse.productRelease = this.posInfo.getProductRelease();
                posInfoResponse.matricola = this.posInfo.getMatricola();
                // A null list leaves numTids at 0 while the four strings are still set.
                if (this.posInfo.getTidInfoList() != null)
                {
                    foreach (TidInfo tidInfo in this.posInfo.getTidInfoList())
                    {
                        // Example: a list of seven entries fills slots 0 to 4, numTids reaches 5,
                        // and the loop stops before the last two.
                        if (posInfoResponse.numTids == POS_MAX_TIDS_NUMBER)
                        {
                            break;
                        }
                        TidInfoStruct tidInfoStruct = new TidInfoStruct();
                        tidInfoStruct.tid = tidInfo.getTid();
                        // PosStatusCode goes out as its int value.
                        tidInfoStruct.posStatusCode = (int)tidInfo.getPosStatusCodeTid();
                        tidInfoStruct.originalIndex = tidInfo.getOriginalIndex();
                        tidInfoStruct.tidAbilitations = tidInfo.getTidAbilitations();
                        tidInfoStruct.currency = tidInfo.currency;
                        tidInfoStruct.countrycode = tidInfo.countrycode;
                        // numTids, which starts at 0 in the new struct, is both the next free slot
                        // and, after the loop, the count of filled slots.
                        posInfoResponse.tids[posInfoResponse.numTids++] = tidInfoStruct;
                    }
                }
            }
            return getBytes(posInfoResponse);
        }
    }
}
