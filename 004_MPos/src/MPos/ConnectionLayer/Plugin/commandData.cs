/*
 * Holds a CLBuffer; the constructor replaces the field's default empty buffer with the one given.
 */
using MPos.ConnectionLayer.Common;

namespace MPos.ConnectionLayer.Plugin
{
    public class commandData
    {
        public commandData(CLBuffer data)
        {
            dataCommand = data;
        }

        CLBuffer dataCommand = new CLBuffer();
    }
}
