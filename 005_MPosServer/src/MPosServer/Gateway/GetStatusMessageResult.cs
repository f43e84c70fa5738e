/*
 * Returns the adapter's latest status message. run checks the header type and stores the result
 * object. getResponse copies its code and description into a struct that is serialized as the
 * reply.
 */
using System;
using System.Runtime.InteropServices;
using MPos.ConnectionLayer;
namespace MPosServer.Gateway
{
    public class GetStatusMessageResult: Command
    {
               [Serializable]
       public struct StatusMessageResultStruct {
            public int code;
            /// <summary>
            /// The description keeps up to 255 characters.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 256)]
            public string description;
       };

        /// <summary>
        /// This is a field, so when the result is null the reply carries whatever the struct
        /// already holds: zero and null on first use, or the previous values after that.
        /// </summary>
        protected StatusMessageResultStruct statusMessageResultStruct;

        public override bool run(ref Command.CommandStruct commandBase, byte[] command)
        {
           if (commandBase.type != CommandType.MOBILEPOSADAPERCOMMANDTYPE_STATUSMESSAGERESULT)
                return false;
            statusMessageResult = MPos.ConnectionLayer.MobilePosAdapter.getInstance().getStatusMessageResult();
            return true;
        }

        protected     StatusMessageResult statusMessageResult;
        
 

        public override byte[] getResponse() 
        {
            if (statusMessageResult != null)
            {
                statusMessageResultStruct.code = statusMessageResult.getCode();
                statusMessageResultStruct.description = statusMessageResult.getDescription();
            }
            return getBytes(statusMessageResultStruct); 
        }
    }
}
