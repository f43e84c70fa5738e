/*
 * Fills the nested extended-receipt struct shared by the refund, reversal and pre-authorization
 * result commands. The single method writes through a ref parameter straight into the caller's own
 * struct field. Each field is copied one for one from the matching getter of ReceiptExtendedData.
 */
using System;
using MPos.ConnectionLayer;

namespace MPosServer.Gateway
{
    /// <summary>
    /// Copies the extended receipt data of a result into the fixed layout the client expects.
    /// </summary>
    public static class ReceiptExtendedDataStructBuilder
    {
        // Build ReceiptExtendedDataStruct from receiptExtendedData; a result without extended
        // data leaves every field empty.
        public static void buildReceiptExtendedData(ref GetRefundResultCommand.ReceiptExtendedDataStruct receiptExtendedDataStruct, ReceiptExtendedData receiptExtendedData)
        {
            // Replacing the whole struct first matters because callers pass a field of a reused
            // struct. Without it, a result with no extended data would resend the previous
            // result's values.
            receiptExtendedDataStruct = new GetRefundResultCommand.ReceiptExtendedDataStruct();
            if (receiptExtendedData == null)
            {
                return;
            }
            // Field names follow the getters one for one, so a field added to the struct stays
            // empty until it is also copied here.
            receiptExtendedDataStruct.ticketNumberEcho = receiptExtendedData.getTicketNumberEcho();
            receiptExtendedDataStruct.warnCardIn = receiptExtendedData.getWarnCardIn();
            receiptExtendedDataStruct.transactionIdentifier = receiptExtendedData.getTransactionIdentifier();
            receiptExtendedDataStruct.aid = receiptExtendedData.getAid();
            receiptExtendedDataStruct.tvr = receiptExtendedData.getTvr();
            receiptExtendedDataStruct.ac = receiptExtendedData.getAc();
            receiptExtendedDataStruct.iad = receiptExtendedData.getIad();
            receiptExtendedDataStruct.arc = receiptExtendedData.getArc();
            receiptExtendedDataStruct.appl_label = receiptExtendedData.getAppl_label();
            receiptExtendedDataStruct.atc = receiptExtendedData.getAtc();
            receiptExtendedDataStruct.tcc = receiptExtendedData.getTcc();
            receiptExtendedDataStruct.tt = receiptExtendedData.getTt();
            receiptExtendedDataStruct.trCC = receiptExtendedData.getTrCC();
            receiptExtendedDataStruct.un = receiptExtendedData.getUn();
            receiptExtendedDataStruct.tsi = receiptExtendedData.getTsi();
            receiptExtendedDataStruct.tac = receiptExtendedData.getTac();
            receiptExtendedDataStruct.cvmr = receiptExtendedData.getCvmr();
            receiptExtendedDataStruct.auc = receiptExtendedData.getAuc();
            receiptExtendedDataStruct.aip = receiptExtendedData.getAip();
            receiptExtendedDataStruct.iac = receiptExtendedData.getIac();
            receiptExtendedDataStruct.cid = receiptExtendedData.getCid();
            receiptExtendedDataStruct.ops = receiptExtendedData.getOps();
            receiptExtendedDataStruct.applPN = receiptExtendedData.getApplPN();
            receiptExtendedDataStruct.ctq = receiptExtendedData.getCtq();
            receiptExtendedDataStruct.aid_l16 = receiptExtendedData.getAid_l16();
        }
    }
}
