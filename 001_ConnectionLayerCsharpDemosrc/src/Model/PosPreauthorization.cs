namespace Connection.Layer.Csharp.Demo.src.Model;

/// <summary>
/// Amount and code of a pre-authorization, with the last outcome.
/// </summary>
public class PosPreauthorization
{
    public int PreAuthorizationAmount { get; set; }

    public string? PreAuthorizationCode { get; set; }

    public PosOperationResultBase PosOperationResultBase { get; } = new PosOperationResultBase();
}
