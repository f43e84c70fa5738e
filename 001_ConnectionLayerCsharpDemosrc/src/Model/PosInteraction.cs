/*
 * Pairs a card interaction request with its response as two nested types. Each is created once
 * with the owner and reached through get-only properties, so bindings keep one object and only its
 * fields change.
 */
namespace Connection.Layer.Csharp.Demo.src.Model;

/// <summary>
/// A card interaction request and the last response to it.
/// </summary>
public class PosInteraction
{
    public RequestData InteractionRequest { get; } = new RequestData();

    /// <summary>
    /// Created empty, so before any response is written it reads as 0 for the ints and null for the
    /// strings.
    /// </summary>
    public ResponseData InteractionResponse { get; } = new ResponseData();

    /// <summary>
    /// The int options are stored as given, with no range check here.
    /// </summary>
    public class RequestData
    {
        public string? CardInteractionCommand { get; set; }

        public string? ApduCommand { get; set; }

        public int HuntingTime { get; set; }

        public int MagOption { get; set; }

        public int IccOption { get; set; }

        public int CtlsOption { get; set; }

        public int SamSlot { get; set; }

        public int PowerOff { get; set; }

        public int LastCommand { get; set; }
    }

    public class ResponseData
    {
        public int ResultCode { get; set; }

        public string? Track1Data { get; set; }

        public string? Track2Data { get; set; }

        public string? Track3Data { get; set; }

        public string? IccCardType { get; set; }

        public string? ClessCardType { get; set; }

        public string? Response { get; set; }

        public string? ResponseHex { get; set; }

        public string? ResponseAscii { get; set; }
    }
}
