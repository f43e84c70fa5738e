/*
 * Collects a totals report as a set of global figures plus one AcquirerStruct entry per acquirer.
 * Entries are built through one working slot: initAcquirerStruct creates a fresh entry in
 * tempAcqStruct, the set...InStruct methods write into it, and addAcquirerStructInList appends it
 * to AcquirerStructList, after which the get...InStruct methods read an entry back by list index.
 * The global figures, acquirer count, optype, result and totals strings are plain fields stored as
 * given, with no arithmetic over the list. getOperationType reports OPERATION_TYPE_TOTALS so code
 * holding a TransactionResult can tell this subtype apart.
 */
using System.Collections.Generic;

namespace MPos.ConnectionLayer
{
    public class TotalsResult : TransactionResult
    {
        /// <summary>
        /// Per-acquirer record of amounts and matching counts for cash back, tip, payment,
        /// reversal, refund and notify entries, plus a total and its sign; every field is an int or
        /// string reached through plain accessors with no validation.
        /// </summary>
        public class AcquirerStruct
        {
            private string acquirerName;
            private string acquirerID;
            /// <summary>
            /// Each amount field is paired with a ...Number count field; the two are set by
            /// separate calls, so nothing keeps an amount consistent with its count.
            /// </summary>
            private int cashBackCredit;
            private int cashBackCreditNumber;
            private int tipCredit;
            private int tipCreditNumber;
            private int payment;
            private int paymentNumber;
            private int reversal;
            private int reversalNumber;
            private int refund;
            private int refundNumber;
            private int notify;
            private int notifyNumber;
            /// <summary>
            /// totalAcquirer is a separate input and is not computed from the other amounts; the
            /// sign is kept as a plain int whose values are not interpreted here.
            /// </summary>
            private int totalAcquirer;
            private int totalAcquirerSign;

            public void setAcquirerName(string acquirerName)
            {
                this.acquirerName = acquirerName;
            }

            public void setacquirerID(string acquirerID)
            {
                this.acquirerID = acquirerID;
            }

            public void setcashBackCredit(int amount)
            {
                this.cashBackCredit = amount;
            }

            public void setcashBackCreditNumber(int num)
            {
                this.cashBackCreditNumber = num;
            }

            public void settipCredit(int amount)
            {
                this.tipCredit = amount;
            }

            public void settipCreditNumber(int num)
            {
                this.tipCreditNumber = num;
            }

            public void setpayment(int amount)
            {
                this.payment = amount;
            }

            public void setpaymentNumber(int num)
            {
                this.paymentNumber = num;
            }

            public void setreversal(int amount)
            {
                this.reversal = amount;
            }

            public void setreversalNumber(int num)
            {
                this.reversalNumber = num;
            }

            public void setrefund(int amount)
            {
                this.refund = amount;
            }

            public void setRefundNumber(int num)
            {
                this.refundNumber = num;
            }

            public void setNotify(int amount)
            {
                this.notify = amount;
            }

            public void setNotifyNumber(int num)
            {
                this.notifyNumber = num;
            }

            public void setTotalAcquirer(int amount)
            {
                this.totalAcquirer = amount;
            }

            public void setTotalAcquirerSign(int sign)
            {
                this.totalAcquirerSign = sign;
            }

            public string getAcquirerName()
            {
                return this.acquirerName;
            }

            public string getacquirerID()
            {
                return this.acquirerID;
            }

            public int getcashBackCredit()
            {
                return this.cashBackCredit;
            }

            public int getcashBackCreditNumber()
            {
                return this.cashBackCreditNumber;
            }

            public int gettipCredit()
            {
                return this.tipCredit;
            }

            public int gettipCreditNumber()
            {
                return this.tipCreditNumber;
            }

            public int getpayment()
            {
                return this.payment;
            }

            public int getpaymentNumber()
            {
                return this.paymentNumber;
            }

            public int getreversal()
            {
                return this.reversal;
            }

            public int getreversalNumber()
            {
                return this.reversalNumber;
            }

            public int getrefund()
            {
                return this.refund;
            }

            public int getRefundNumber()
            {
                return this.refundNumber;
            }

            public int getNotify()
            {
                return this.notify;
            }

            public int getNotifyNumber()
            {
                return this.notifyNumber;
            }

            public int getTotalAcquirer()
            {
                return this.totalAcquirer;
            }

            /// <summary>
            /// Returns the value stored by setTotalAcquirerSign; the getter and setter put the
            /// words in a different order.
            /// </summary>
            public int getTotalSignAcquirer()
            {
                return this.totalAcquirerSign;
            }
        }

        /// <summary>
        /// Public and mutable, so callers can add, remove or reorder entries directly; the
        /// index-based getters read whatever order the list holds at call time.
        /// </summary>
        public List<AcquirerStruct> AcquirerStructList = new List<AcquirerStruct>();
        /// <summary>
        /// The four global fields hold figures supplied by the caller; they are not summed from the
        /// list entries.
        /// </summary>
        private int global;
        private int globalSign;
        private int globalNotify;
        private int globalNotifySign;
        /// <summary>
        /// Stored as given by setAcquirerNumber and never derived from or checked against
        /// AcquirerStructList.Count.
        /// </summary>
        private int acquirerNumber;
        /// <summary>
        /// Entry currently being built; it is null until initAcquirerStruct runs, so any
        /// set...InStruct call before then throws NullReferenceException.
        /// </summary>
        private AcquirerStruct tempAcqStruct;
        private int optype;
        private string remoteTotals;
        private string localTotals;
        /// <summary>
        /// Plain int kept apart from any result-code enum; it stays 0 until setTotalsResult is
        /// called.
        /// </summary>
        private int totalsResult;

        public override OperationType getOperationType()
        {
            return OperationType.OPERATION_TYPE_TOTALS;
        }

        /// <summary>
        /// Puts a new, empty entry in the working slot; an entry already appended stays in the list
        /// unchanged. Call this before setting the fields of each acquirer.
        /// </summary>
        public void initAcquirerStruct()
        {
            this.tempAcqStruct = new AcquirerStruct();
        }

        /// <summary>
        /// Appends the slot's object itself, not a copy, so set...InStruct calls made afterwards
        /// still change the appended entry, and calling this twice without initAcquirerStruct in
        /// between adds the same object twice. Calling it before initAcquirerStruct appends null.
        /// </summary>
        public void addAcquirerStructInList()
        {
            this.AcquirerStructList.Add(this.tempAcqStruct);
        }

        public void setOptype(int optype)
        {
            this.optype = optype;
        }

        public void setTotalsResult(int totalsResult)
        {
            this.totalsResult = totalsResult;
        }

        public void setRemoteTotals(string remoteTotals)
        {
            this.remoteTotals = remoteTotals;
        }

        public void setLocalTotals(string localTotals)
        {
            this.localTotals = localTotals;
        }

        /// <summary>
        /// Stores the amount as given, with no check against the per-acquirer totals in
        /// AcquirerStructList.
        /// </summary>
        public void setGlobalTotalAcquirers(int amount)
        {
            this.global = amount;
        }

        public void setGlobalTotalSignAcquirers(int sig)
        {
            this.globalSign = sig;
        }

        public void setGlobalToNotify(int amount)
        {
            this.globalNotify = amount;
        }

        public void setGlobalSignToNotify(int sig)
        {
            this.globalNotifySign = sig;
        }

        public void setAcquirerNumber(int num)
        {
            this.acquirerNumber = num;
        }

        public int getOptype()
        {
            return this.optype;
        }

        public int getTotalsResult()
        {
            return this.totalsResult;
        }

        public string getRemoteTotals()
        {
            return this.remoteTotals;
        }

        public string getLocalTotals()
        {
            return this.localTotals;
        }

        public int getGlobalTotalAcquirers()
        {
            return this.global;
        }

        public int getGlobalTotalSignAcquirers()
        {
            return this.globalSign;
        }

        public int getGlobalToNotify()
        {
            return this.globalNotify;
        }

        public int getGlobalSignToNotify()
        {
            return this.globalNotifySign;
        }

        public int getAcquirerNumber()
        {
            return this.acquirerNumber;
        }

        /// <summary>
        /// Each set...InStruct writes to tempAcqStruct; after addAcquirerStructInList that object
        /// is also the last listed entry, until initAcquirerStruct replaces the slot.
        /// </summary>
        public void setAcquirerNameInStruct(string acquirerName)
        {
            this.tempAcqStruct.setAcquirerName(acquirerName);
        }

        public void setAcquirerIDInStruct(string aquirerID)
        {
            this.tempAcqStruct.setacquirerID(aquirerID);
        }

        /// <summary>
        /// Amounts and counts are separate calls: for example, setCashBackCreditInStruct(500) with
        /// no matching count call leaves that entry's cashBackCreditNumber at 0.
        /// </summary>
        public void setCashBackCreditInStruct(int cashBackCredit)
        {
            this.tempAcqStruct.setcashBackCredit(cashBackCredit);
        }

        public void setcashBackCreditNumberInStruct(int num)
        {
            this.tempAcqStruct.setcashBackCreditNumber(num);
        }

        public void setTipCreditInStruct(int amount)
        {
            this.tempAcqStruct.settipCredit(amount);
        }

        public void setTipCreditNumberInStruct(int num)
        {
            this.tempAcqStruct.settipCreditNumber(num);
        }

        public void setPaymentInStruct(int amount)
        {
            this.tempAcqStruct.setpayment(amount);
        }

        public void setPaymentNumberInStruct(int num)
        {
            this.tempAcqStruct.setpaymentNumber(num);
        }

        public void setReversalInStruct(int amount)
        {
            this.tempAcqStruct.setreversal(amount);
        }

        public void setReversalNumberInStruct(int num)
        {
            this.tempAcqStruct.setreversalNumber(num);
        }

        public void setRefundInStruct(int amount)
        {
            this.tempAcqStruct.setrefund(amount);
        }

        public void setRefundNumberInStruct(int num)
        {
            this.tempAcqStruct.setRefundNumber(num);
        }

        public void setToNotifyInStruct(int amount)
        {
            this.tempAcqStruct.setNotify(amount);
        }

        public void setToNotifyNumberInStruct(int num)
        {
            this.tempAcqStruct.setNotifyNumber(num);
        }

        public void setTotalAcquirerInStruct(int amount)
        {
            this.tempAcqStruct.setTotalAcquirer(amount);
        }

        /// <summary>
        /// The set...InStruct calls may come in any order, since each writes its own field; only
        /// initAcquirerStruct has to come first.
        /// </summary>
        public void setTotalSignAcquirerInStruct(int sign)
        {
            this.tempAcqStruct.setTotalAcquirerSign(sign);
        }

        /// <summary>
        /// Each get...InStruct reads AcquirerStructList[index] and never tempAcqStruct, so an entry
        /// not yet added cannot be read here; an index outside 0..Count-1 throws
        /// ArgumentOutOfRangeException. Example: after two init/set/add rounds, index 1 returns the
        /// second acquirer's values and index 2 throws.
        /// </summary>
        public string getAcquirerNameInStruct(int index)
        {
            return this.AcquirerStructList[index].getAcquirerName();
        }

        public string getAcquirerIDInStruct(int index)
        {
            return this.AcquirerStructList[index].getacquirerID();
        }

        public int getCashBackCreditInStruct(int index)
        {
            return this.AcquirerStructList[index].getcashBackCredit();
        }

        public int getcashBackCreditNumberInStruct(int index)
        {
            return this.AcquirerStructList[index].getcashBackCreditNumber();
        }

        public int getTipCreditInStruct(int index)
        {
            return this.AcquirerStructList[index].gettipCredit();
        }

        public int getTipCreditNumberInStruct(int index)
        {
            return this.AcquirerStructList[index].gettipCreditNumber();
        }

        public int getPaymentInStruct(int index)
        {
            return this.AcquirerStructList[index].getpayment();
        }

        public int getPaymentNumberInStruct(int index)
        {
            return this.AcquirerStructList[index].getpaymentNumber();
        }

        public int getReversalInStruct(int index)
        {
            return this.AcquirerStructList[index].getreversal();
        }

        public int getReversalNumberInStruct(int index)
        {
            return this.AcquirerStructList[index].getreversalNumber();
        }

        public int getRefundInStruct(int index)
        {
            return this.AcquirerStructList[index].getrefund();
        }

        public int getRefundNumberInStruct(int index)
        {
            return this.AcquirerStructList[index].getRefundNumber();
        }

        public int getToNotifyInStruct(int index)
        {
            return this.AcquirerStructList[index].getNotify();
        }

        public int getToNotifyNumberInStruct(int index)
        {
            return this.AcquirerStructList[index].getNotifyNumber();
        }

        public int getTotalAcquirerInStruct(int index)
        {
            return this.AcquirerStructList[index].getTotalAcquirer();
        }

        public int getTotalSignAcquirerInStruct(int index)
        {
            // Returns the sign that setTotalSignAcquirerInStruct stored for that entry, read
            // through getTotalSignAcquirer.
            return this.AcquirerStructList[index].getTotalSignAcquirer();
        }
    }

}
