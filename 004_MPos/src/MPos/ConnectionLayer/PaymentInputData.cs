namespace MPos.ConnectionLayer
{
    /// <summary>
    /// The input of ConnectionLayer.payment(PaymentInputData); that entry point reads no field of
    /// it.
    /// </summary>
    public class PaymentInputData
    {
    }
}
