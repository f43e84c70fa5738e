/*
 * Converts a Receipt from the connection layer into ReceiptStruct, a fixed-layout block of up to
 * 200 rows that can be marshalled as part of a reply.
 */
using System;
using System.Runtime.InteropServices;
using MPos.ConnectionLayer;

namespace MPosServer.Gateway
{
    public static class ReceiptStructBuilder
    {
        private const int RECEIPT_MAX_ROWS_NUMBER = 200;

        // ReceiptStruct Definition
        [Serializable]
        public struct ReceiptStruct
        {
            public int numReceiptRows;
            public int signatureRequired;

            /// <summary>
            /// The marshalled size is always 200 rows, whatever numReceiptRows says.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = RECEIPT_MAX_ROWS_NUMBER)]
            public ReceiptRowStruct[] rows;
        };

        // receiptRowStruct Definition
        [Serializable]
        public struct ReceiptRowStruct
        {
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 49)]
            public String text;

            public int attribute;
        };

        // Build ReceiptStruct from receipt
        public static void buildReceipt(ref ReceiptStruct receiptStruct, Receipt receipt)
        {
            int rowIter = 0;

            // The count comes from the receipt itself, not from the loop below.
            receiptStruct.numReceiptRows = receipt.getNumReceiptRows();
            receiptStruct.signatureRequired = (receipt.isSignatureRequired()) ? 1 : 0;
            // The array is always allocated at full length so that it matches SizeConst. For a
            // 30-row receipt, rows 0 to 29 are filled and rows 30 to 199 keep null text and
            // attribute 0.
            receiptStruct.rows = new ReceiptRowStruct[RECEIPT_MAX_ROWS_NUMBER];

            foreach (ReceiptRow receiptRow in receipt.getRows())
            {
                receiptStruct.rows[rowIter].attribute = receiptRow.getAttribute();
                receiptStruct.rows[rowIter].text = receiptRow.getText();
                rowIter++;
            }
        }
    }
}
