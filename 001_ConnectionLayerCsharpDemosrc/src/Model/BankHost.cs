namespace Connection.Layer.Csharp.Demo.src.Model;

/// <summary>
/// The bank host settings as the DLL tab edits them; the DLL command copies them into the
/// library's BankHost.
/// </summary>
public class BankHost
{
    public int HostConnectionType { get; set; }

    public string? IpAddress { get; set; }

    public int TcpPort { get; set; }

    public int HostTransportProtocol { get; set; }

    public string? Gtid { get; set; }

    public string? GprsApn { get; set; }

    public string? GprsUserName { get; set; }

    public string? GprsPassword { get; set; }

    public int TlsCertificateId { get; set; }

    public string? PersonalizationId { get; set; }

    public int GtIndex { get; set; }

    public int IgnoreConnectionParameters { get; set; }
}
