/*
 * Contract for objects that expose a single parameterless void run method.
 */
namespace MPos.ConnectionLayer
{
    public interface IRunnable
    {
        void run();
    }
}
