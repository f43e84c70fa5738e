/// <summary>
/// Holds the settings for one host: an IP address string, a port, and two integer settings,
/// tmsConnOpt and tmsTlsCert. The accessors store and return values without checking them, so unset
/// fields stay null or zero and any range checks are left to callers.
/// </summary>
public class TmsHost
{
    private string tmsIpAddress;
    private int tmsIpPort;
    private int tmsConnOpt;
    private int tmsTlsCert;

    public string getTmsIpAddress()
    {
        return tmsIpAddress;
    }

    public void setTmsIpAddress(string tmsIpAddress)
    {
        this.tmsIpAddress = tmsIpAddress;
    }

    public int getTmsIpPort()
    {
        return tmsIpPort;
    }

    public void setTmsIpPort(int tmsIpPort)
    {
        this.tmsIpPort = tmsIpPort;
    }

    public int getTmsConnOpt()
    {
        return tmsConnOpt;
    }

    public void setTmsConnOpt(int tmsConnOpt)
    {
        this.tmsConnOpt = tmsConnOpt;
    }

    public int getTmsTlsCert()
    {
        return tmsTlsCert;
    }

    public void setTmsTlsCert(int tmsTlsCert)
    {
        this.tmsTlsCert = tmsTlsCert;
    }
}
