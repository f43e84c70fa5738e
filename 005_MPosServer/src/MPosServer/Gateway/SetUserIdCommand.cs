/*
 * Sets the user ID on the adapter. run checks the header type and length, marshals the request and
 * passes its userId to setUserID. The reply reuses the request struct, with header type 0 and an
 * empty user ID.
 */
using System;
using System.Runtime.InteropServices;
using MPos.ConnectionLayer;

namespace MPosServer.Gateway
{
    public class SetUserIdCommand : Command
    {

        [Serializable]
        public struct SetUserIdStruct
        {
            public Command.CommandStruct commandBase;
            /// <summary>
            /// The user ID keeps up to 31 characters.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 32)]
            public string userId;
        }
        
        /// <summary>
        /// The reply is the same size as the request. Its header type 0 and empty userId carry no
        /// result.
        /// </summary>
        public override byte[] getResponse() 
        {
            SetUserIdStruct response = new SetUserIdStruct();
            response.userId = "";
            response.commandBase.type = 0;
            return getBytes(response);
        }


        public override bool run(ref Command.CommandStruct commandBase, byte[] command) 
        {
            if (commandBase.type != CommandType.MOBILEPOSADAPERCOMMANDTYPE_SETUSERID)
                return false;

            if (command == null || command.Length < Marshal.SizeOf(typeof(SetUserIdStruct)))
                return false;

            GCHandle handle = GCHandle.Alloc(command, GCHandleType.Pinned);

            SetUserIdStruct cs = (SetUserIdStruct)Marshal.PtrToStructure(
                                            handle.AddrOfPinnedObject(), typeof(SetUserIdStruct));
            handle.Free();

            MPos.ConnectionLayer.MobilePosAdapter.getInstance().setUserID(cs.userId);
           return true;
        }
    }
}
