namespace Connection.Layer.Csharp.Demo.src.Model;

/// <summary>
/// The original transaction a retroactive reversal undoes, as typed, with the last outcome.
/// </summary>
public class PosRetroactiveReversal
{
    public string? CardPan { get; set; }

    public string? Aiic { get; set; }

    public string? Amount { get; set; }

    public string? AutCode { get; set; }

    public string? Stan { get; set; }

    public string? Date { get; set; }

    public string? Time { get; set; }

    public string? PreAuthCode { get; set; }

    public PosOperationResultBase PosOperationResultBase { get; } = new PosOperationResultBase();
}
