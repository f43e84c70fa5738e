/*
 * Carries one terminal-id entry of the POS information: the id string, its PosStatusCode, its
 * index and a 64-bit abilitations value. Currency and country code are kept as public fields with
 * no accessors. GetPosInfoCommand copies each entry into a fixed-size TidInfoStruct for the
 * gateway reply, at most five entries per reply.
 */
namespace MPos.ConnectionLayer
{
    /// <summary>
    /// One terminal id (GT slot) of the terminal, with its status, slot index and abilitations.
    /// </summary>
    public class TidInfo
    {
        /// <summary>
        /// Read directly by GetPosInfoCommand, which copies currency and countrycode into ByValTStr
        /// fields of size 4.
        /// </summary>
        public string currency;
        public string countrycode;
        private string tid;
        private PosStatusCode posStatusCodeTid;
        private int originalIndex;
        private long tidAbilitations;

        public void setTid(string tid)
        {
            this.tid = tid;
        }

        public string getTid()
        {
            return tid;
        }

        public void setPosStatusCodeTid(PosStatusCode posStatusCodeTid)
        {
            this.posStatusCodeTid = posStatusCodeTid;
        }

        public PosStatusCode getPosStatusCodeTid()
        {
            return posStatusCodeTid;
        }

        public void setOriginalIndex(int originalIndex)
        {
            this.originalIndex = originalIndex;
        }

        public int getOriginalIndex()
        {
            return originalIndex;
        }

        public void setTidAbilitations(long tidAbilitations)
        {
            this.tidAbilitations = tidAbilitations;
        }

        public long getTidAbilitations()
        {
            return tidAbilitations;
        }
    }
}
