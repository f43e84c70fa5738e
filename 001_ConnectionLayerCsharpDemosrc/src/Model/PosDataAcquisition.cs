/*
 * Groups a data acquisition request and its response as nested types, each created once with its
 * owner.
 */
namespace Connection.Layer.Csharp.Demo.src.Model;

/// <summary>
/// A data acquisition request and the last response to it.
/// </summary>
public class PosDataAcquisition
{
    public RequestData DataAcquisitionRequest { get; } = new RequestData();

    /// <summary>
    /// Get-only, so a binding path through it keeps one object. It reads as zeros and null until
    /// its fields are set.
    /// </summary>
    public ResponseData DataAcquisitionResponse { get; } = new ResponseData();

    public class RequestData
    {
        public int ActionValue { get; set; }

        public int Timeout { get; set; }

        public int CustomerCancel { get; set; }

        public int ShowOnDisplay { get; set; }
    }

    public class ResponseData
    {
        public int Result { get; set; }

        public int ActionValue { get; set; }

        public int FormatCode { get; set; }

        public string? Data { get; set; }
    }
}
