/*
 * Specialises the transaction-result command for DLL results and reformats their acquirer text.
 * run keeps only non-null results of the DLL operation type. getResponse copies the base header,
 * then turns the hex acquirer string into semicolon-terminated fields, decoding some from hex and
 * keeping others raw.
 */
using System;
using MPos.ConnectionLayer;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;

namespace MPosServer.Gateway
{
    public class GetDllResultCommand : GetTransactionResultCommand
    {
        [Serializable]
        public struct DllResultStruct
        {
            public TransactionResultStruct transactionResultBase;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 999)]
            public String acquirerList;
        }

        private DllResultStruct dllResultStruct;

        public override bool run(ref Command.CommandStruct commandBase, byte[] command)
        {
            if (!base.run(ref commandBase, command))
            {
                return false;
            }

            if (transactionResult == null || transactionResult.getOperationType() != OperationType.OPERATION_TYPE_DLL)
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Each pair of hex digits becomes one character with that code; for example "4142" gives
        /// code points 65 and 66. A trailing odd digit is dropped by the integer division.
        /// </summary>
        public static string HexToString(string HexString)
        {
            string result = "";
            for (int i = 0; i < HexString.Length / 2; i++)
            {
                int n = Convert.ToInt32(HexString.Substring(i * 2, 2), 16);
                result += Char.ConvertFromUtf32(n);
            }
            return result;
        }

        public override byte[] getResponse()
        {
            base.getResponse();

            dllResultStruct.transactionResultBase = transactionResultStruct;

            DllResult dllResult = (DllResult)transactionResult;

            // The acquirer text is split on the hex text of separators, only where a byte starts
            // (an even offset); empty pieces are kept, so field positions stay aligned.
            String[] acquirerList = dllResult.getAcquirer() == null ? new String[0] : Regex.Split(dllResult.getAcquirer(), "(?<=^(?:[0-9A-Fa-f]{2})*)(?:3B|0A)");
            // Every piece, empty or not, gets a trailing semicolon. For example, "413B42" splits
            // into "41" and "42" and becomes "A;42;".
            dllResultStruct.acquirerList = "";
            for (int i = 0; i < acquirerList.Length; i++)
            {
                // In each group of three pieces, the middle one (index 1, 4, 7, ...) is kept as
                // hex text and the others are decoded.
                if (i % 3 == 1)
                {
                    dllResultStruct.acquirerList += acquirerList[i] + ";";
                }
                else
                {
                    dllResultStruct.acquirerList += HexToString(acquirerList[i]) + ";";
                }
            }
            return getBytes(dllResultStruct);
        }
    }
}
