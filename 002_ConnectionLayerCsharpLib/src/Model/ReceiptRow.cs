using System.Runtime.InteropServices;

namespace Connection.Layer.Csharp.Lib.src.Model
{
    /// <summary>
    /// One receipt row: up to 48 characters of text and its attribute bits.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct ReceiptRow
    {
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 49)]
        public string text;

        public int attribute;
    }
}
