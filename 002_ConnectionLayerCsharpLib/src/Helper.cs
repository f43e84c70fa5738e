using System;
using System.Text;

namespace Connection.Layer.Csharp.Lib
{
    /// <summary>
    /// Converts fixed-size byte buffers filled by the native adapter into .NET strings.
    /// </summary>
    public class Helper
    {
        public static string BytesToString(byte[] bytes)
        {
            // The buffer is read as a C string up to the first zero byte, or in full if none is
            // found.
            int length = Array.IndexOf(bytes, (byte)0);
            int count = length >= 0 ? length : bytes.Length;
            // Encoding.Default is the system ANSI code page on .NET Framework, the same encoding
            // the marshaller uses for the string parameters in JalreraCLibInterop.
            return Encoding.Default.GetString(bytes, 0, count);
        }
    }
}
