using System.Runtime.InteropServices;

namespace Connection.Layer.Csharp.Lib.src.Model
{
    /// <summary>
    /// Result of a local (1), daily (2) or host (3) totals session, with up to 20 acquirers.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public class TotalResult
    {
        public TransactionResult responseBase;

        public int TotalResulType;
        public int NumberOfAcquirer;
        public int GlobalTotal;

        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 20)]
        public TotalAcquirer[] Acquirer;
    }
}
