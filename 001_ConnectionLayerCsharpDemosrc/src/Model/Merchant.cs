namespace Connection.Layer.Csharp.Demo.src.Model;

/// <summary>
/// The merchant of an operation, kept with its result.
/// </summary>
public class Merchant
{
}
