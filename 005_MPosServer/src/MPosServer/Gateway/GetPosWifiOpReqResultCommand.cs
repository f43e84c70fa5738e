/*
 * Reports the WiFi access point the POS is using now. run checks the header type and stores the
 * adapter's latest WiFi operation result. getResponse then copies that access point's essid and
 * rssi into a fixed-size reply. getResponse reads the field that run sets, so run must come first.
 * If there is no result or no current access point, the reply goes out with both strings left
 * null.
 */
using System;
using System.Runtime.InteropServices;
using MPos.ConnectionLayer;
namespace MPosServer.Gateway
{ 
    public class GetPosWifiOpReqResultCommand : PosWifiOpCommand
    {

        [Serializable]
        public struct GetPosWifiOpReqResultCommandResponse
        {
            /// <summary>
            /// Each string field is marshalled as a 2049-character block, so up to 2048 characters
            /// fit before the terminator.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 2049)]
            public string essid;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 2049)]
            public string rssi;
        }

        private MobilePosAdapter.PosWifiOpReqResult posWifiOpReqResult;

        public override byte[] getResponse() 
        {            
            GetPosWifiOpReqResultCommandResponse response = new GetPosWifiOpReqResultCommandResponse();
            if (posWifiOpReqResult == null || posWifiOpReqResult.getPosWifiAPcurr() == null)
            {
                return getBytes(response);
            }
            response.essid = posWifiOpReqResult.getPosWifiAPcurr().getEssid();
            response.rssi = posWifiOpReqResult.getPosWifiAPcurr().getRssi();

            return getBytes(response);
        }

        public override bool run(ref Command.CommandStruct commandBase, byte[] command)
        {
            if (commandBase.type != CommandType.MOBILEPOSADAPERCOMMANDTYPE_POSWIFIOPREQRESULT )
                return false;

            posWifiOpReqResult = MPos.ConnectionLayer.MobilePosAdapter.getInstance().getPosWifiOpReqResult();
            return true;
        }
    }
}
