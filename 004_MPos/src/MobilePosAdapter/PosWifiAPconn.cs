/*
 * A mutable holder of eight values named for a wifi link: SSID, password, a connection option
 * number, static IP, gateway, backup gateway, subnet mask and primary DNS. Each private field has
 * a matching get and set pair that reads or replaces it directly, with no checks, so null strings
 * and any option number pass through unchanged. Until a setter runs, the string fields are null
 * and wifiConnOpt is 0. Nothing synchronizes access, so when one instance is shared, a later
 * setter call changes what every holder reads.
 */
namespace MobilePosAdapter
{
    public class PosWifiAPconn
    {

        private string wifiSSID;
        private string wifiPwd;
        private int wifiConnOpt;
        private string wifiStaticIp;
        private string wifiGtw;
        private string wifiGtwBkp;
        private string wifiSubnetMask;
        private string wifiPrimaryDNS;

        public string getWifiSSID()
        {
            return wifiSSID;
        }

        public void setWifiSSID(string wifiSSID)
        {
            this.wifiSSID = wifiSSID;
        }

        public string getWifiPwd()
        {
            return wifiPwd;
        }

        public void setWifiPwd(string wifiPwd)
        {
            this.wifiPwd = wifiPwd;
        }



       public int getWifiConnOpt()
        {
            return wifiConnOpt;
        }

        public void setWifiConnOpt(int wifiConnOpt)
        {
            this.wifiConnOpt = wifiConnOpt;
        }


        public string getWifiStaticIp()
        {
            return wifiStaticIp;
        }

        public void setWifiStaticIp(string wifiStaticIp)
        {
            this.wifiStaticIp = wifiStaticIp;
        }

        public string getWifiGtw()
        {
            return wifiGtw;
        }

        public void setWifiGtw(string wifiGtw)
        {
            this.wifiGtw = wifiGtw;
        }

        public string getWifiGtwBkp()
        {
            return wifiGtwBkp;
        }

        public void setWifiGtwBkp(string wifiGtwBkp)
        {
            this.wifiGtwBkp = wifiGtwBkp;
        }

        public string getWifiSubnetMask()
        {
            return wifiSubnetMask;
        }

        public void setWifiSubnetMask(string wifiSubnetMask)
        {
            this.wifiSubnetMask = wifiSubnetMask;
        }

        public string getWifiPrimaryDNS()
        {
            return wifiPrimaryDNS;
        }

        public void setWifiPrimaryDNS(string wifiPrimaryDNS)
        {
            this.wifiPrimaryDNS = wifiPrimaryDNS;
        }

    }
}
