/*
 * Plain data holder for a national card read. It carries a transaction id, an integer operation
 * result and card type, and the holder's identity, date and place details, all as strings.
 * ReadNationalCardViewModel uses one instance of it as the backing store for its displayed fields.
 */
namespace Connection.Layer.Csharp.Demo.src.Model;

public class ReadNationalCardResult
{
    /// <summary>
    /// ReadNationalCardViewModel exposes neither this field nor OperationResult, and the command
    /// does not copy them.
    /// </summary>
    public string TransactionId { get; set; }

    public int OperationResult { get; set; }

    /// <summary>
    /// This is the card type reported by the read, separate from the card type the user selected as
    /// input.
    /// </summary>
    public int CardType { get; set; }

    public string FiscalCode { get; set; }

    public string CardIdNumber { get; set; }

    public string ExpirationDate { get; set; }

    public string FamilyName { get; set; }

    public string GivenName { get; set; }

    public string IssueDate { get; set; }

    public string Gender { get; set; }

    public string BirthDate { get; set; }

    public string BirthCity { get; set; }

    public string BirthProvince { get; set; }

    public string CityOfResidence { get; set; }

    public string ProvinceOfResidence { get; set; }
}
