using System;

namespace Connection.Layer.Csharp.Lib.src
{
    public static class EnumHelper
    {
        /// <summary>
        /// The member name, or the number for a value the enum does not define.
        /// </summary>
        public static string StringValueOf(Enum value)
        {
            return value.ToString();
        }
    }
}
