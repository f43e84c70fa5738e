/*
 * Base of each gateway command: run(byte[]) decodes the leading CommandStruct and passes it with
 * the whole block to the subclass run. That run returns false for a type it does not own. A caller
 * can therefore offer a block to one command after another until one returns true, then call
 * getResponse on that one. fromBytes and getBytes convert between byte arrays and sequential
 * structs through a pinned buffer.
 */
using System;
using System.Runtime.InteropServices;

namespace MPosServer.Gateway
{
    /// <summary>
    /// One gateway command: decodes the header of a request block and, when the type is its own,
    /// performs the request and builds the reply struct.
    /// </summary>
    public abstract class Command
    {
        [Serializable]
        public struct CommandStruct
        {
            public CommandType type;
        }

        [Serializable]
        public struct ResponseStruct
        {
            public int type;
        }

        public bool run(byte[] command)
        {
            // A block too short for even the type field is rejected before any marshalling.
            if (command == null || command.Length < Marshal.SizeOf(typeof(CommandStruct)))
            {
                return false;
            }
            CommandStruct commandBase = fromBytes<CommandStruct>(command);
            return run(ref commandBase, command);
        }

        public abstract bool run(ref CommandStruct commandBase, byte[] command);

        public abstract byte[] getResponse();

        protected static T fromBytes<T>(byte[] command)
        {
            // Pinning stops the collector from moving the array while PtrToStructure reads from
            // its address; the finally frees the handle even when the read throws.
            GCHandle handle = GCHandle.Alloc(command, GCHandleType.Pinned);
            try
            {
                return (T)Marshal.PtrToStructure(handle.AddrOfPinnedObject(), typeof(T));
            }
            finally
            {
                handle.Free();
            }
        }

        protected byte[] getBytes(object structure)
        {
            // Marshal.SizeOf on the boxed struct gives its unmanaged size, so the array fits the
            // whole layout, fixed-width string and array slots included.
            byte[] bytes = new byte[Marshal.SizeOf(structure)];
            GCHandle handle = GCHandle.Alloc(bytes, GCHandleType.Pinned);
            try
            {
                // false, because the new buffer holds no earlier structure whose contents need
                // releasing.
                Marshal.StructureToPtr(structure, handle.AddrOfPinnedObject(), false);
            }
            finally
            {
                handle.Free();
            }
            return bytes;
        }
    }
}
