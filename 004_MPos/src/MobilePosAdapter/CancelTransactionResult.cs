/*
 * Empty class with no members, fields or behavior.
 */
namespace MobilePosAdapter
{
    class CancelTransactionResult
    {
        
    }
}
