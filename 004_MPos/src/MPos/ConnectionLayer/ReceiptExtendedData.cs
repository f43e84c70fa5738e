/*
 * Holds twenty-five independent string values, one per receipt field, each written by its own set
 * method and read back by the matching get method. Nothing here parses, checks or links the
 * values, so the class is a plain carrier that can be filled partly and in any order. In the
 * gateway, GetPaymentResultCommand takes the instance from a PaymentResult and passes it to
 * ReceiptExtendedDataStructBuilder.buildReceiptExtendedData. That builder fills the receipt part
 * of the payment reply from it.
 */
namespace MPos.ConnectionLayer
{
    /// <summary>
    /// The receipt data fields of a transaction (EMV data and the like), in field-id order 0 to 24.
    /// </summary>
    public class ReceiptExtendedData
    {
        /// <summary>
        /// The fields are declared in field-id order: ticketNumberEcho is id 0, warnCardIn id 1,
        /// transactionIdentifier id 2, and so on to aid_l16 at id 24.
        /// </summary>
        private string ticketNumberEcho;
        private string warnCardIn;
        private string transactionIdentifier;
        /// <summary>
        /// aid and aid_l16 are separate fields; setting one leaves the other as it was.
        /// </summary>
        private string aid;
        private string tvr;
        private string ac;
        private string iad;
        private string arc;
        /// <summary>
        /// The accessor names keep this field's underscore form, setAppl_label and getAppl_label,
        /// so callers must use them as spelled.
        /// </summary>
        private string appl_label;
        private string atc;
        private string tcc;
        private string tt;
        private string trCC;
        private string un;
        private string tsi;
        private string tac;
        private string cvmr;
        private string auc;
        private string aip;
        private string iac;
        private string cid;
        private string ops;
        private string applPN;
        private string ctq;
        private string aid_l16;

        /// <summary>
        /// Each setter stores the given string as it is: null, empty or any length is accepted, and
        /// a later call replaces the earlier value.
        /// </summary>
        public void setTicketNumberEcho(string ticketNumberEcho)
        {
            this.ticketNumberEcho = ticketNumberEcho;
        }

        /// <summary>
        /// Each getter returns null for a field that was never set, since string fields start as
        /// null, so readers such as the receipt struct builder receive null for unfilled fields.
        /// </summary>
        public string getTicketNumberEcho()
        {
            return ticketNumberEcho;
        }

        public void setWarnCardIn(string warnCardIn)
        {
            this.warnCardIn = warnCardIn;
        }

        public string getWarnCardIn()
        {
            return warnCardIn;
        }

        /// <summary>
        /// No setter touches any field but its own, so filling one field never changes another.
        /// </summary>
        public void setTransactionIdentifier(string transactionIdentifier)
        {
            this.transactionIdentifier = transactionIdentifier;
        }

        public string getTransactionIdentifier()
        {
            return transactionIdentifier;
        }

        public void setAid(string aid)
        {
            this.aid = aid;
        }

        public string getAid()
        {
            return aid;
        }

        public void setTvr(string tvr)
        {
            this.tvr = tvr;
        }

        public string getTvr()
        {
            return tvr;
        }

        public void setAc(string ac)
        {
            this.ac = ac;
        }

        public string getAc()
        {
            return ac;
        }

        public void setIad(string iad)
        {
            this.iad = iad;
        }

        public string getIad()
        {
            return iad;
        }

        public void setArc(string arc)
        {
            this.arc = arc;
        }

        public string getArc()
        {
            return arc;
        }

        public void setAppl_label(string appl_label)
        {
            this.appl_label = appl_label;
        }

        public string getAppl_label()
        {
            return appl_label;
        }

        public void setAtc(string atc)
        {
            this.atc = atc;
        }

        public string getAtc()
        {
            return atc;
        }

        public void setTcc(string tcc)
        {
            this.tcc = tcc;
        }

        public string getTcc()
        {
            return tcc;
        }

        public void setTt(string tt)
        {
            this.tt = tt;
        }

        public string getTt()
        {
            return tt;
        }

        public void setTrCC(string trCC)
        {
            this.trCC = trCC;
        }

        public string getTrCC()
        {
            return trCC;
        }

        public void setUn(string un)
        {
            this.un = un;
        }

        public string getUn()
        {
            return un;
        }

        public void setTsi(string tsi)
        {
            this.tsi = tsi;
        }

        public string getTsi()
        {
            return tsi;
        }

        public void setTac(string tac)
        {
            this.tac = tac;
        }

        public string getTac()
        {
            return tac;
        }

        public void setCvmr(string cvmr)
        {
            this.cvmr = cvmr;
        }

        public string getCvmr()
        {
            return cvmr;
        }

        public void setAuc(string auc)
        {
            this.auc = auc;
        }

        public string getAuc()
        {
            return auc;
        }

        public void setAip(string aip)
        {
            this.aip = aip;
        }

        public string getAip()
        {
            return aip;
        }

        public void setIac(string iac)
        {
            this.iac = iac;
        }

        public string getIac()
        {
            return iac;
        }

        public void setCid(string cid)
        {
            this.cid = cid;
        }

        public string getCid()
        {
            return cid;
        }

        public void setOps(string ops)
        {
            this.ops = ops;
        }

        public string getOps()
        {
            return ops;
        }

        public void setApplPN(string applPN)
        {
            this.applPN = applPN;
        }

        public string getApplPN()
        {
            return applPN;
        }

        public void setCtq(string ctq)
        {
            this.ctq = ctq;
        }

        public string getCtq()
        {
            return ctq;
        }

        /// <summary>
        /// aid_l16 is the last field, id 24; it is stored and returned with no relation to aid.
        /// </summary>
        public void setAid_l16(string aid_l16)
        {
            this.aid_l16 = aid_l16;
        }

        public string getAid_l16()
        {
            return aid_l16;
        }
    }
}
