/*
 * Pads one line of receipt text with spaces to a fixed width, chosen by flag bits in the first
 * attribute byte. The public format picks the width and alignment, and the private format overload
 * builds the padded text into the row field. The public method then returns that field, which each
 * call overwrites.
 */
using System;
using System.Linq;
using System.Text;

namespace MPos.ConnectionLayer.Plugin
{
    public class ReceiptFormatter
    {
        private String row;

        public String format(String text, byte[] attributes)
        {
            int rowSize = 24; // Size of normal row for defaultPosManager formatting.

            // Bit 32 selects the 48-character row. Bit 1 centres, otherwise bit 2 right-aligns,
            // otherwise the text is left-aligned, so centring wins when both bits are set.
            if ((attributes[0] & 32) != 0)
            {
                rowSize = 48; // Size of bigchar row.
            }
            else
            {
                rowSize = 24;
            }

            if ((attributes[0] & 1) != 0)
            {
                formatCenteredRow(text, rowSize);
            }
            else if ((attributes[0] & 2) != 0)
            {
                formatRightAlignedRow(text, rowSize);
            }
            else
            {
                formatLeftAlignedRow(text, rowSize);
            }

            return row;
        }

        private void formatLeftAlignedRow(String text, int rowSize)
        {
            int textLength = text.Length;
            format(text, 0, rowSize - textLength);
        }

        private void formatRightAlignedRow(String text, int rowSize)
        {
            int textLength = text.Length;
            format(text, rowSize - textLength, 0);
        }

        private void formatCenteredRow(String text, int rowSize)
        {
            int textLength = text.Length;
            // Odd spare space goes to the right: length 11 in a 24-character row gives 6 spaces
            // left and 7 right. Text longer than the row gives negative sizes, so no padding is
            // added.
            format(text, (rowSize - textLength) / 2, rowSize - (rowSize - textLength) / 2 - textLength);
        }

        private void format(String text, int leftFillerSize, int rightFillerSize)
        {
            String leftFiller = buildFiller(leftFillerSize);
            String rightFiller = buildFiller(rightFillerSize);
            row = leftFiller + text + rightFiller;
        }

        private String buildFiller(int fillerSize)
        {
            StringBuilder fillerBuilder = new StringBuilder();
            for (int i = 0; i < fillerSize; i++)
            {
                fillerBuilder.Append(' ');
            }
            return fillerBuilder.ToString();
        }
    }
}
