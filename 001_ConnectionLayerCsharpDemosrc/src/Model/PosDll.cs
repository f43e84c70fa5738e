namespace Connection.Layer.Csharp.Demo.src.Model;

/// <summary>
/// The bank host of a parameter download, with the receipt and acquirer list it gave.
/// </summary>
public class PosDll
{
    public BankHost BankHost { get; set; } = new BankHost();

    public string? Receipt { get; set; }

    public string? AcquirerList { get; set; }
}
