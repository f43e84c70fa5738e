using System;
using MPos.ConnectionLayer;
using System.Runtime.InteropServices;

namespace MPosServer.Gateway
{
    /// <summary>
    /// Returns the adapter's current connection error code.
    /// </summary>
    class GetConnectionErrorCodeCommand : Command
    {
        [Serializable]
        public struct GetConnectionErrorCodeResponse
        {
            public ResponseStruct response;
            public int result;
        }

        private ConnectionError result;

        public override bool run(ref Command.CommandStruct commandBase, byte[] command)
        {
            if (commandBase.type != (int)CommandType.GET_CONNECTION_ERROR_CODE)
            {
                return false;
            }

            // The request is checked to be at least a header long, although nothing from it is
            // used afterwards.
            if (command == null || command.Length < Marshal.SizeOf(typeof(CommandStruct)))
            {
                return false;
            }

            GCHandle handle = GCHandle.Alloc(command, GCHandleType.Pinned);
            CommandStruct requestCommand = (CommandStruct)Marshal.PtrToStructure(handle.AddrOfPinnedObject(), typeof(CommandStruct));
            handle.Free();

            result = MPos.ConnectionLayer.MobilePosAdapter.getInstance().getConnectionError();

            return true;
        }

        /// <summary>
        /// Valid only after a successful run; otherwise result is null.
        /// </summary>
        public override byte[] getResponse()
        {
            GetConnectionErrorCodeResponse posGetConnectionErrorCodeResponse = new GetConnectionErrorCodeResponse();

            posGetConnectionErrorCodeResponse.response.type = (int)CommandType.NO_INTERNT_COMMAND;
            posGetConnectionErrorCodeResponse.result = (int)result.getConnectionErrorCode();

            return getBytes(posGetConnectionErrorCodeResponse);
        }
    }
}
