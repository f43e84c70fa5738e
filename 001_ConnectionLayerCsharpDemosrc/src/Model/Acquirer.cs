namespace Connection.Layer.Csharp.Demo.src.Model;

/// <summary>
/// The acquirer of an operation, kept with its result.
/// </summary>
public class Acquirer
{
}
