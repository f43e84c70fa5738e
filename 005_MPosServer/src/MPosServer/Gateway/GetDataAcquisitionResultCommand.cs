using System;
using System.Runtime.InteropServices;
using MPos.ConnectionLayer;

namespace MPosServer.Gateway
{
    /// <summary>
    /// Fetches the latest data acquisition result and returns it in a fixed layout with no response
    /// header.
    /// </summary>
    public class GetDataAcquisitionResultCommand : DataAcquisitionCommand
    {
        DataAcquisitionResult dataAcquisitionResult;

        [Serializable]
        public struct GetDataAcquisitionResultCommandResponse
        {
            public int result;
            public int actionValue;
            public int dataFormat;
            /// <summary>
            /// Fixed 2049-byte field; longer data is cut to fit when marshalled.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 2049)]
            public String data;
        }
        /// <summary>
        /// Valid only after a successful run; otherwise dataAcquisitionResult is null.
        /// </summary>
        public override byte[] getResponse()
        {
            GetDataAcquisitionResultCommandResponse response = new GetDataAcquisitionResultCommandResponse();
            response.result = dataAcquisitionResult.GetResult();
            response.actionValue = dataAcquisitionResult.GetActionValue();
            response.dataFormat = dataAcquisitionResult.GetDataAcquisitionFormatCode();
            response.data = dataAcquisitionResult.GetData();

            return getBytes(response);
        }

        public override bool run(ref Command.CommandStruct commandBase, byte[] command)
        {
            if (commandBase.type != (int)CommandType.GET_DATA_ACQUISITION_RESULT)
            {
                return false;
            }

            dataAcquisitionResult = MPos.ConnectionLayer.MobilePosAdapter.getInstance().getDataAcquisitionResult();

            return true;
        }
    }
}
