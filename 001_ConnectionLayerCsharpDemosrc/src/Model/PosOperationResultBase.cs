namespace Connection.Layer.Csharp.Demo.src.Model;

/// <summary>
/// The outcome of one operation as a tab shows it: result fields and the receipt text.
/// </summary>
public class PosOperationResultBase
{
    public string? Receipt { get; set; }

    public Acquirer? Acquirer { get; set; }

    public Merchant? Merchant { get; set; }

    public int Result { get; set; }

    public string? ErrorCode { get; set; }

    public string? Message1 { get; set; }

    public int CardEntryMode { get; set; }

    public string? CardHolderVerificationMethod { get; set; }

    public int ReceiptIsPresent { get; set; }
}
