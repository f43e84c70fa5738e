namespace Connection.Layer.Csharp.Demo.src.Model;

/// <summary>
/// One entry of a choice list: the number the command sends and the text shown.
/// </summary>
public class ComboBoxItem
{
    public int Index { get; set; }

    public string? Name { get; set; }
}
