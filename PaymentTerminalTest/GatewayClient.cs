/*
 * Talks to the gateway over TCP from tests, using the same struct layouts as the server. The
 * static helpers marshal request structs to bytes and reply bytes back to structs, and header
 * builds the common command header. Each instance owns one connection. send does one write and
 * reads an exact reply size, call and callForInt build on it, and waitEvent polls the event queue
 * through callForInt. A reply that fails to arrive replaces the connection, so the next request
 * starts on a fresh stream.
 */
using System;
using System.Diagnostics;
using System.Net.Sockets;
using System.Runtime.InteropServices;
using System.Threading;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using MPos.ConnectionLayer;
using MPosServer.Gateway;

namespace PaymentTerminalTest
{
    /// <summary>
    /// A client of the gateway: sends a request struct in one write and reads one reply.
    /// </summary>
    public class GatewayClient : IDisposable
    {
        /// <summary>
        /// Connects as soon as the object is created, so constructing a client throws when no
        /// gateway listens on local port 10000.
        /// </summary>
        private TcpClient tcp = new TcpClient("127.0.0.1", 10000);

        public static byte[] toBytes(object request)
        {
            // Sized by the marshaled layout, not the managed one, so ByValTStr strings count at
            // their SizeConst.
            byte[] bytes = new byte[Marshal.SizeOf(request)];
            GCHandle handle = GCHandle.Alloc(bytes, GCHandleType.Pinned);
            // false is used because the buffer is new and zeroed; there is no old structure in it
            // to release.
            Marshal.StructureToPtr(request, handle.AddrOfPinnedObject(), false);
            handle.Free();
            return bytes;
        }

        public static T fromBytes<T>(byte[] bytes)
        {
            GCHandle handle = GCHandle.Alloc(bytes, GCHandleType.Pinned);
            // The array must hold at least Marshal.SizeOf(T) bytes. call guarantees this by asking
            // send for exactly that size.
            T value = (T)Marshal.PtrToStructure(handle.AddrOfPinnedObject(), typeof(T));
            handle.Free();
            return value;
        }

        public static Command.CommandStruct header(CommandType type)
        {
            Command.CommandStruct commandBase = new Command.CommandStruct();
            commandBase.type = type;
            return commandBase;
        }

        /// <summary>
        /// Sends the bytes and reads a reply of the given size; null when none comes within the
        /// wait (the gateway answers nothing to a request it does not take).
        /// </summary>
        public byte[] send(byte[] request, int replySize, int waitMilliseconds = 5000)
        {
            tcp.GetStream().Write(request, 0, request.Length);
            // Set after the write and before the reads. The limit applies to each Read call, not
            // to the whole reply.
            tcp.ReceiveTimeout = waitMilliseconds;
            byte[] reply = new byte[replySize];
            int read = 0;
            try
            {
                while (read < replySize)
                {
                    int n = tcp.GetStream().Read(reply, read, replySize - read);
                    // A zero-byte read means the gateway closed the socket. The assert throws its
                    // own exception type, which the catch below does not take.
                    Assert.AreNotEqual(0, n, "gateway closed the connection");
                    read += n;
                }
            }
            catch (System.IO.IOException)
            {
                // A timed-out or broken read leaves the stream in an unknown state, possibly with
                // part of a reply or a late one still to come. A new connection keeps that from
                // being read as the answer to the next request.
                tcp.Close();
                tcp = new TcpClient("127.0.0.1", 10000);
                return null;
            }
            return reply;
        }

        public T call<T>(object request)
        {
            // The expected reply size is the marshaled size of T, so T must match the struct the
            // answering command sends, byte for byte.
            byte[] reply = send(toBytes(request), Marshal.SizeOf(typeof(T)));
            Assert.IsNotNull(reply, "no reply to " + request);
            return fromBytes<T>(reply);
        }

        public T call<T>(CommandType type)
        {
            return call<T>(header(type));
        }

        /// <summary>The int result that follows the response header.</summary>
        public int callForInt(object request)
        {
            // 8 bytes are a 4-byte header followed by one int. Bytes 4 to 7 are read in machine
            // order, so on a little-endian host the bytes 1, 0, 0, 0 there give 1.
            byte[] reply = send(toBytes(request), 8);
            Assert.IsNotNull(reply, "no reply to " + request);
            return BitConverter.ToInt32(reply, 4);
        }

        public int callForInt(CommandType type)
        {
            return callForInt(header(type));
        }

        /// <summary>Polls GETEVENT until the event comes, dropping the others.</summary>
        public void waitEvent(MobilePosAdapterEvent expected, int seconds = 30)
        {
            Stopwatch watch = Stopwatch.StartNew();
            while (watch.Elapsed.TotalSeconds < seconds)
            {
                // Each GETEVENT takes one event. Events other than the expected one are consumed
                // and lost, so waits for a series of events must follow the order in which they
                // arrive.
                if (callForInt(CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETEVENT) == (int)expected)
                {
                    return;
                }
                // 100 ms between polls; the default 30 s allows about 300 polls before the assert
                // fails.
                Thread.Sleep(100);
            }
            Assert.Fail("no " + expected + " within " + seconds + " s");
        }

        public void Dispose()
        {
            tcp.Close();
        }
    }
}
