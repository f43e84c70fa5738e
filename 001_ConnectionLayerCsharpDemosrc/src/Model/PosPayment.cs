using System.Collections.ObjectModel;

namespace Connection.Layer.Csharp.Demo.src.Model;

/// <summary>
/// Amounts and filter choices of a payment, refund or reversal, with the last outcome.
/// </summary>
public class PosPayment
{
    public int PaymentAmount { get; set; }

    public int PaymentCashbackAmount { get; set; }

    public int RefundAmount { get; set; }

    public ObservableCollection<ComboBoxItem>? ComboBoxItems { get; set; }

    public PosOperationResultBase PosOperationResultBase { get; } = new PosOperationResultBase();
}
