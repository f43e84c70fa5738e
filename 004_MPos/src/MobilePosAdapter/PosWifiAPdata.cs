/*
 * Mutable pair of strings, essid and rssi, each with a plain get and set method and no checks.
 * Both start as null.
 */
namespace MobilePosAdapter
{
    public class PosWifiAPdata
    {


        private string essid;
        private string rssi;


        public string getEssid()
        {
            return essid;
        }

        public void setEssid(string essid)
        {
            this.essid = essid;
        }

        public string getRssi()
        {
            return rssi;
        }

        public void setRssi(string rssi)
        {
            this.rssi = rssi;
        }

    }
}
