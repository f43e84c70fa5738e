/*
 * Returns totals per acquirer. After the base class fetches the transaction result and run
 * confirms it is a totals operation, getResponse fills a fixed-size struct for serialization. It
 * copies the base fields, the global total, the totals type and up to 20 acquirer entries. The
 * acquirer array always has 20 slots, so the reply has one size, and NumberOfAcquirer tells the
 * receiver how many slots are filled.
 */
using System;
using System.Runtime.InteropServices;
using MPos.ConnectionLayer;

namespace MPosServer.Gateway
{    
    public class GetTotalResultCommand: GetTransactionResultCommand
    {

        /// <summary>
        /// Size=72 fixes each entry's marshalled size. The 17-byte name is padded to 20 bytes so
        /// the ints are aligned, then 13 ints add 52 bytes.
        /// </summary>
        [Serializable]
        [StructLayout(LayoutKind.Sequential, Size=72)]
        public struct AcquirerStructLocal
        {
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 17)]
            public string acquirerName;
            public int DCCOperationType;
            public int PaymentTotals;
            public int PaymentNumber;
            public int ReversalTotals;
            public int ReversalNumber;
            public int CashBackCreditPaymentNumber;
            public int TipCreditPaymentsTotals;
            public int TipCreditPaymentNumber;
            public int CreditRefundsTotals;
            public int CreditRefundsNumber;
            public int ToNotifyPaymentsTotals;
            public int ToNotifyPaymentNumber;
            public int AcquirerTotals;
        }

        [Serializable]
        public struct TotalResultStruct
        {
            public GetTransactionResultCommand.TransactionResultStruct transactionResultBase;
            public int TotalResultType;
            public int NumberOfAcquirer;
            public int GlobalTotal;
            /// <summary>
            /// getResponse allocates exactly 20 elements to match this SizeConst.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 20)]
            public AcquirerStructLocal[] Acquirer;
        };

        TotalResultStruct totalResultStruct;

        public override bool run(ref Command.CommandStruct commandBase, byte[] command)
        {
            if (!base.run(ref commandBase, command))
                return false;
            if (transactionResult == null || transactionResult.getOperationType() != OperationType.OPERATION_TYPE_TOTALS)
                return false;
            return true;
            
        }

        public override byte[] getResponse()
        {
            base.getResponse();

            totalResultStruct.transactionResultBase = transactionResultStruct;
            // This cast relies on run having accepted only OPERATION_TYPE_TOTALS.
            TotalsResult result = (TotalsResult)transactionResult;
            totalResultStruct.GlobalTotal = result.getGlobalTotalAcquirers();
            // The reply holds at most 20 acquirers.
            totalResultStruct.NumberOfAcquirer = Math.Min(result.AcquirerStructList.Count, 20);
            totalResultStruct.TotalResultType = result.getOptype();
            // For example, with 3 acquirers NumberOfAcquirer is 3, and slots 3 to 19 keep default
            // values: null names and zero counts.
            totalResultStruct.Acquirer = new AcquirerStructLocal[20];

            int i = 0;
            foreach (TotalsResult.AcquirerStruct current in result.AcquirerStructList)
            {
                totalResultStruct.Acquirer[i].acquirerName = current.getAcquirerName();
                totalResultStruct.Acquirer[i].AcquirerTotals = current.getTotalAcquirer();
                totalResultStruct.Acquirer[i].CashBackCreditPaymentNumber = current.getcashBackCreditNumber();
                totalResultStruct.Acquirer[i].CreditRefundsNumber = current.getRefundNumber();
                totalResultStruct.Acquirer[i].CreditRefundsTotals = current.getrefund();
                // DCCOperationType is not taken from the result; it is written as 0 for every
                // entry.
                totalResultStruct.Acquirer[i].DCCOperationType = 0;
                totalResultStruct.Acquirer[i].PaymentNumber = current.getpaymentNumber();
                totalResultStruct.Acquirer[i].PaymentTotals = current.getpayment();
                totalResultStruct.Acquirer[i].ReversalNumber = current.getreversalNumber();
                totalResultStruct.Acquirer[i].ReversalTotals = current.getreversal();
                totalResultStruct.Acquirer[i].TipCreditPaymentNumber = current.gettipCreditNumber();
                totalResultStruct.Acquirer[i].TipCreditPaymentsTotals = current.gettipCredit();
                totalResultStruct.Acquirer[i].ToNotifyPaymentNumber = current.getNotifyNumber();
                totalResultStruct.Acquirer[i].ToNotifyPaymentsTotals = current.getNotify();

                i++;

                // Copying stops after the twentieth entry to stay inside the array. With 25
                // acquirers, entries 21 to 25 are dropped and NumberOfAcquirer is 20.
                if (i == 20)
                    break;
            }


            return getBytes(totalResultStruct);
        }
    }
}
