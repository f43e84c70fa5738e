/*
 * Holds a TransactionResultCode, a request code, a status code, a list of PosWifiAPdata entries
 * and one current entry. The constructor creates an empty list and an empty current entry, so
 * those getters do not return null unless setPosWifiAPcurr is given null. The three enum fields
 * start at their default zero value. addPosWifiConnectionListElement adds entries one at a time.
 * getPosWifiAPList returns the live list itself, so changes made through it show up in this
 * object.
 */
using MPos.ConnectionLayer;
using System.Collections.Generic;

namespace MobilePosAdapter
{
    public class PosWifiOpReqResult
    {

        private TransactionResultCode result;
        private PosWifiOpReqCode posWifiOpReqCode;
        private List<PosWifiAPdata> posWifiAPList;
        private PosWifiOpReqResultStatusCode posWifiOpReqResultStatusCode;
        private PosWifiAPdata posWifiAPcurr;

        public PosWifiOpReqResult()
        {
            posWifiAPList = new List<PosWifiAPdata>();
            posWifiAPcurr = new PosWifiAPdata();
        }

        public void setResult(TransactionResultCode result)
        {
            this.result = result;
        }

        public TransactionResultCode getResult()
        {
            return result;
        }


        public List<PosWifiAPdata> getPosWifiAPList()
        {
            return posWifiAPList;
        }

        public void addPosWifiConnectionListElement(PosWifiAPdata posWifiAPdata)
        {
            posWifiAPList.Add(posWifiAPdata);
        }

   

        public PosWifiAPdata getPosWifiAPcurr()
        {
            return posWifiAPcurr;
        }

        public void setPosWifiAPcurr(PosWifiAPdata posWifiAPcurr)
        {
            this.posWifiAPcurr = posWifiAPcurr;
        }

        public PosWifiOpReqCode getPosWifiOpReqCode()
        {
            return posWifiOpReqCode;
        }

        public void setPosWifiOpReqCode(PosWifiOpReqCode posWifiOpReqCode)
        {
            this.posWifiOpReqCode = posWifiOpReqCode;
        }
        

        public PosWifiOpReqResultStatusCode getPosWifiOpReqResultStatusCode()
        {
            return posWifiOpReqResultStatusCode;
        }

        public void setPosWifiOpReqResultStatusCode(PosWifiOpReqResultStatusCode posWifiOpReqResultStatusCode)
        {
            this.posWifiOpReqResultStatusCode = posWifiOpReqResultStatusCode;
        }
    }
}
