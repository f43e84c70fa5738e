/*
 * Fetches the latest data acquisition result from the shared adapter and serialises its result
 * code, action value, format code and data into a fixed reply. run only stores the result object
 * and getResponse reads it, so replies repeat the last stored result until the next accepted run.
 */
using System;
using System.Runtime.InteropServices;
using MPos.ConnectionLayer;

namespace MPosServer.Gateway
{
    public class GetDataAcquisitionResultCommand : DataAcquisitionCommand
    {
        private Logger logger = new Logger("GetDataAcquisitionResultCommand");

        DataAcquisitionResult dataAcquisitionResult;

        /// <summary>
        /// This reply has no ResponseStruct header. It starts with the result code, and the data
        /// text sits in a 2049-character buffer.
        /// </summary>
        [Serializable]
        public struct GetDataAcquisitionResultCommandResponse
        {
            public int result;
            public int actionValue;
            public int dataFormat;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 2049)]
            public String data;
        }
        /// <summary>
        /// Before any data acquisition the reply is all zeros.
        /// </summary>
        public override byte[] getResponse()
        {
            GetDataAcquisitionResultCommandResponse response = new GetDataAcquisitionResultCommandResponse();
            if (dataAcquisitionResult == null)
            {
                return getBytes(response);
            }
            response.result = dataAcquisitionResult.GetResult();
            response.actionValue = dataAcquisitionResult.GetActionValue();
            response.dataFormat = dataAcquisitionResult.GetDataAcquisitionFormatCode();
            response.data = dataAcquisitionResult.GetData();

            // The debug line prints format, data and result in that order, which differs from the
            // struct order.
            logger.debug("GetDataAcquisitionResultCommand.getResponse(): " + response.dataFormat + ", " + response.data + ", " + response.result);

            return getBytes(response);
        }

        public override bool run(ref Command.CommandStruct commandBase, byte[] command)
        {
            if (commandBase.type != CommandType.MOBILEPOSADAPERCOMMANDTYPE_DATA_ACQUISITION_RESULT)
            {
                return false;
            }

            dataAcquisitionResult = MPos.ConnectionLayer.MobilePosAdapter.getInstance().getDataAcquisitionResult();

            return true;
        }
    }
}
