/*
 * Handles the data-acquisition request. run checks the header type and the block length, copies
 * the raw bytes into DataAcquisitionCommandStruct, turns its integer flags into booleans and hands
 * a DataAcquisitionRequest to the adapter singleton. getResponse then returns a fixed
 * acknowledgement, so the gateway sends the same reply whatever the adapter call did.
 */
using System;
using System.Runtime.InteropServices;
using MPos.ConnectionLayer;

namespace MPosServer.Gateway
{
    public class DataAcquisitionCommand : Command
    {
        public override bool run(ref CommandStruct commandBase, byte[] command)
        {
            if (commandBase.type != MPosServer.Gateway.CommandType.MOBILEPOSADAPERCOMMANDTYPE_DATA_ACQUISITION)
            {
                return false;
            }

            // A block shorter than the whole struct is declined with false. The gateway then moves
            // on to the next command and does not read past the end of the array.
            if (command == null || command.Length < Marshal.SizeOf(typeof(DataAcquisitionCommandStruct)))
            {
                return false;
            }

            // The array is pinned only while PtrToStructure copies it into a managed struct, so
            // the handle is freed right after the copy.
            GCHandle gchCommand = GCHandle.Alloc(command, GCHandleType.Pinned);
            DataAcquisitionCommandStruct dataAcquisitionInputBuffer = (DataAcquisitionCommandStruct)Marshal.PtrToStructure(gchCommand.AddrOfPinnedObject(), typeof(DataAcquisitionCommandStruct));
            gchCommand.Free();

            DataAcquisitionRequest dataAcquisitionRequest = new DataAcquisitionRequest();

            dataAcquisitionRequest.actionValue = dataAcquisitionInputBuffer.actionValue;
            dataAcquisitionRequest.timeout = dataAcquisitionInputBuffer.timeout;
            // Only the value 1 means true. 0, 2 or any other value gives false.
            dataAcquisitionRequest.customerCancel = (dataAcquisitionInputBuffer.customerCancel == 1);
            dataAcquisitionRequest.showOnDisplay = (dataAcquisitionInputBuffer.showOnDisplay == 1);

            MPos.ConnectionLayer.MobilePosAdapter.getInstance().dataAcquisition(dataAcquisitionRequest);

            return true;
        }

        public override byte[] getResponse()
        {
            DataAcquisitionResponse response = new DataAcquisitionResponse();
            response.response.type = 0;
            response.result = 1;
            return getBytes(response);
        }

        /// <summary>
        /// Field order and sizes must match the byte layout of the incoming request, because the
        /// struct is read straight from the received bytes.
        /// </summary>
        [Serializable]
        public struct DataAcquisitionCommandStruct
        {
            public CommandStruct commandBase;

            public int actionValue;
            public int timeout;
            public int customerCancel;
            public int showOnDisplay;
        }

        [Serializable]
        public struct DataAcquisitionResponse
        {
            public ResponseStruct response;
            public int result;
        }
    }
}
