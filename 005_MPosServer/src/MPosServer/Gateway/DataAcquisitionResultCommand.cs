using System;
using System.Runtime.InteropServices;
using MPos.ConnectionLayer;

namespace MPosServer.Gateway
{
    /// <summary>
    /// Request carries only the header; there is no payload.
    /// </summary>
    public struct GetDataAcquisitionResultCommandStruct
    {
        public Command.CommandStruct commandBase;
    }

    public struct GetDataAcquisitionResultResponse
    {
        public Command.ResponseStruct response;
        public int dataType;

        /// <summary>
        /// At most 255 characters reach the client. Longer values are cut when marshalled.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 256)]
        public String value;

        public int status;
    }

    public class GetDataAcquisitionResultCommand : Command
    {
        private Logger logger = new Logger("GetDataAcquisitionResultCommand");

        /// <summary>
        /// Accepts without reading the adapter; the result is fetched later, in getResponse.
        /// </summary>
        public override bool run(ref CommandStruct commandBase, byte[] command)
        {
            if (commandBase.type != MPosServer.Gateway.CommandType.MOBILEPOSADAPERCOMMANDTYPE_DATA_ACQUISITION_RESULT)
            {
                return false;
            }
            return true;
        }

        public override byte[] getResponse()
        {
            // The result is read when the reply is built, so it reflects the adapter state at send
            // time.
            DataAcquisitionResult result = MobilePosAdapter.getInstance().getDataAcquisitionResult();
            GetDataAcquisitionResultResponse response = new GetDataAcquisitionResultResponse();
            response.response.type = 0;
            response.dataType = result.dataType;
            response.value = result.value;
            response.status = result.status;

            logger.debug("GetDataAcquisitionResultCommand.getResponse(): "+ result.dataType + ", "+ result.value+", "+ result.status);

            return getBytes(response);
        }
    }
}
