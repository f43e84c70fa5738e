/*
 * Holds a bank host's settings for a DLL as private fields behind get/set pairs. The object does
 * no checking or conversion, so every value reaches its reader exactly as set, null strings and
 * zero numbers included.
 */
namespace MPos.ConnectionLayer
{
    /// <summary>
    /// The acquirer host a DLL configures on the terminal: address, gateway slot, certificate and transport.
    /// </summary>
    public class BankHost
    {
        /// <summary>
        /// Unset string fields stay null and unset numbers stay 0, since nothing initializes them.
        /// </summary>
        private string ipAddress;
        private int tcpPort;
        /// <summary>
        /// gtIndex and gtId are separate fields, and nothing keeps them consistent, so callers set
        /// both.
        /// </summary>
        private int gtIndex;
        private string gtId;
        private int tlsCertificateId;
        private string personalizationId;
        /// <summary>
        /// Typed as HostTransportProtocol and HostConnectionType rather than the ints the interop
        /// BankHost uses for hostTransportProtocol and hostConnectionType.
        /// </summary>
        private HostTransportProtocol transportProtocol;
        private HostConnectionType connectionType;
        /// <summary>
        /// Defaults to false until setIgnoreConnectionParameters is called.
        /// </summary>
        private bool ignoreConnectionParameters;
        /// <summary>
        /// The three GPRS values can be set independently, and none depends on the connection type
        /// set here.
        /// </summary>
        private string gprsAPN;
        private string gprsUserName;
        private string gprsPassword;

        /// <summary>
        /// Stores the reference as given. An address longer than 15 characters is not rejected
        /// here, though the interop BankHost has room for only that many.
        /// </summary>
        public void setIpAddress(string ipAddress)
        {
            this.ipAddress = ipAddress;
        }

        public string getIpAddress()
        {
            return ipAddress;
        }

        /// <summary>
        /// Any int is accepted, because there is no port range check.
        /// </summary>
        public void setTcpPort(int tcpPort)
        {
            this.tcpPort = tcpPort;
        }

        public int getTcpPort()
        {
            return tcpPort;
        }

        public void setGtIndex(int gtIndex)
        {
            this.gtIndex = gtIndex;
        }

        public int getGtIndex()
        {
            return gtIndex;
        }

        public void setGtId(string gtId)
        {
            this.gtId = gtId;
        }

        public string getGtId()
        {
            return gtId;
        }

        public void setTlsCertificateId(int tlsCertificateId)
        {
            this.tlsCertificateId = tlsCertificateId;
        }

        public int getTlsCertificateId()
        {
            return tlsCertificateId;
        }

        public void setPersonalizationId(string personalizationId)
        {
            this.personalizationId = personalizationId;
        }

        public string getPersonalizationId()
        {
            return personalizationId;
        }

        public void setTransportProtocol(HostTransportProtocol transportProtocol)
        {
            this.transportProtocol = transportProtocol;
        }

        public HostTransportProtocol getTransportProtocol()
        {
            return transportProtocol;
        }

        public void setConnectionType(HostConnectionType connectionType)
        {
            this.connectionType = connectionType;
        }

        public HostConnectionType getConnectionType()
        {
            return connectionType;
        }

        public void setIgnoreConnectionParameters(bool ignoreConnectionParameters)
        {
            this.ignoreConnectionParameters = ignoreConnectionParameters;
        }

        public bool isIgnoreConnectionParameters()
        {
            return ignoreConnectionParameters;
        }

        public void setGprsAPN(string gprsAPN)
        {
            this.gprsAPN = gprsAPN;
        }

        public void setGprsUserName(string gprsUserName)
        {
            this.gprsUserName = gprsUserName;
        }

        public void setGprsPassword(string gprsPassword)
        {
            this.gprsPassword = gprsPassword;
        }
    }
}
