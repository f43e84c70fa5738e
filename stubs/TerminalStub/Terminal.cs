/*
 * Holds the simulated terminal's state and answers each host request from it. Link threads call
 * onFrame and tick, and the standard-input thread calls command; each of these takes this object's
 * lock, and so do attach and detach, so their state changes never interleave. A received frame is
 * dropped on a bad ETX or CRC or on a repeated counter; otherwise it is ACKed, dispatched by type,
 * and the queued answer is flushed as one write. Payments and similar requests become journal
 * entries, and totals and close session are recomputed from that journal. No bank, card or network
 * is ever contacted: card data, APDU responses, approval codes and stripe tracks are all computed
 * from the STAN, the amount and a sequence counter.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Text;

namespace TerminalStub
{
    /// <summary>
    /// The terminal's state and its answer to each request. Every entry point takes the lock on
    /// this object, so frames, timers and standard-input commands never interleave.
    /// </summary>
    public class Terminal
    {
        private static readonly string[] ACQUIRER_ID = { "000000000101", "000000000202" };
        private static readonly string[] ACQUIRER_NAME = { "STAND-IN CREDIT ACQ", "STAND-IN DEBIT ACQ" };
        private static readonly string[] NETWORKS = { "STANDIN-AP,-42", "STANDIN-GUEST,-63", "LAB-NET,-78" };
        private static readonly Dictionary<int, string> NAMES = new Dictionary<int, string>
        {
            { 0x01, "authentication" }, { 0x03, "dll" }, { 0x04, "close session" }, { 0x05, "payment" },
            { 0x06, "ACK" }, { 0x07, "reversal" }, { 0x08, "last result" }, { 0x09, "menu" },
            { 0x0E, "get status" }, { 0x11, "totals" }, { 0x13, "update prepare" }, { 0x14, "update block" },
            { 0x15, "update start" }, { 0x16, "automatic operation" }, { 0x17, "status" }, { 0x1F, "reboot" },
            { 0x21, "data acquisition" }, { 0x22, "card interaction" }, { 0x27, "wifi" },
            { 0x28, "pre-authorization" }, { 0x29, "refund" }, { 0x30, "cancel" }, { 0x31, "status message" },
            { 0x33, "send file" }, { 0x801, "customized start" }, { 0x802, "customized stop" }
        };

        private Settings settings;
        private Link link;
        private int counter, stan, sequence;
        private string[] gtTid = new string[5], gtId = new string[5];
        private int[] gtStatus = new int[5];
        private List<Txn> journal = new List<Txn>();
        private int lastResultType, lastReceiptType;
        private byte[] lastResultBody;
        private Receipt lastReceipt;
        private string lastReceiptTid;
        private Pending pending;
        private List<Pending> timers = new List<Pending>();
        private bool wifiConnected;
        private string wifiAp = "";
        private long customizedAmount = -1;
        private string fileName;
        private MemoryStream file, updateKit;
        private long fileSize, updateSize;
        private bool updatePrepared;

        /// <summary>The card "presented": masked PAN, technology bits (as 9F8618), debit or credit.</summary>
        private class Card
        {
            public string pan, aid = "";
            public int tech;
            public bool debit;
            public int acquirer { get { return debit ? 1 : 0; } }
        }

        /// <summary>One financial operation of the journal, as answered.</summary>
        private class Txn
        {
            public string kind, tid, trx = "", approval = "", preauthCode = "", extTrxId = "", user = "";
            public int type, result, stan, optype;
            public long amount, cashback, authorized;
            public DateTime time;
            public Card card;
            public bool online = true, reversed, closed, preauthOpen;
            public byte[] f47, f48;
            public Txn original;
        }

        /// <summary>An operation waiting (a held card read) or a timed action.</summary>
        private class Pending
        {
            public int type;
            public string what;
            public DateTime due;
            public Action complete, cancel;
        }

        public Terminal(Settings settings)
        {
            this.settings = settings;
            for (int i = 0; i < settings.tids.Count; i++)
            {
                gtTid[i] = settings.tids[i];
                gtId[i] = (long.Parse(settings.gtId) + i).ToString("D6");
                gtStatus[i] = i < settings.gtStatus.Count ? settings.gtStatus[i] : 0x30;
            }
        }

        // ------------------------------------------------------------------ link

        public void attach(Link newLink)
        {
            lock (this)
            {
                if (link != null) link.close();
                link = newLink;
                resetTransient();
            }
        }

        public void detach(Link oldLink)
        {
            lock (this)
            {
                if (link != oldLink) return;
                link = null;
                resetTransient();
            }
        }

        private void resetTransient()
        {
            pending = null;
            timers.Clear();
            file = null;
            updateKit = null;
            updatePrepared = false;
        }

        /// <summary>Every frame sent takes the next counter value, ACKs included, across reconnects.</summary>
        private void send(int type, Body body, string note)
        {
            byte[] data = body.toArray();
            if (link == null || link.isClosed())
            {
                Log.line("-- no host connected: " + type.ToString("X4") + " not sent");
                return;
            }
            int c = counter++ & 0xFF;
            Log.line("-> " + type.ToString("X4") + " #" + c.ToString("X2") + " " + name(type) + " " + data.Length + "B"
                + (note == null ? "" : "  " + note));
            link.write(Frame.build(type, c, settings.serial, data));
        }

        /// <summary>A frame followed by the 0017 that ends the operation on the host.</summary>
        private void answer(int type, Body body, string note)
        {
            send(type, body, note);
            sendStatus();
        }

        private static string name(int type)
        {
            string n;
            if (type == 0x8001) return "end (8001)";
            if (NAMES.TryGetValue(type & 0x7FFF, out n)) return (type & 0x8000) != 0 ? n + " result" : n;
            return "?";
        }

        /// <summary>Checks, ACKs (never an ACK) and answers one received frame.</summary>
        public void onFrame(Link from, byte[] frame)
        {
            lock (this)
            {
                if (from != link) return;
                int type = Frame.type(frame);
                int c = frame[4];
                string head = "<- " + type.ToString("X4") + " #" + c.ToString("X2") + " " + name(type) + " " + (frame.Length - 38) + "B";
                if (!Frame.isValid(frame) || c == from.lastReceivedCounter)
                {
                    Log.line(head + (Frame.isValid(frame) ? "  repeated counter" : "  bad ETX or CRC") + ": dropped");
                    return;
                }
                from.lastReceivedCounter = c;
                Log.line(head);
                if (type == 0x0006) return;
                send(0x0006, new Body(), null);
                try
                {
                    dispatch(type, Tlv.parse(Frame.body(frame)));
                }
                catch (Exception e)
                {
                    Log.line("   cannot handle " + type.ToString("X4") + ": " + e.Message);
                }
                from.flush();
            }
        }

        public void tick(Link from)
        {
            lock (this)
            {
                if (from != link) return;
                DateTime now = DateTime.Now;
                if (pending != null && now >= pending.due)
                {
                    Pending p = pending;
                    pending = null;
                    p.complete();
                }
                foreach (Pending t in timers.FindAll(x => now >= x.due))
                {
                    timers.Remove(t);
                    t.complete();
                }
                from.flush();
            }
        }

        public void command(string line)
        {
            lock (this)
            {
                string[] parts = line.Split(new char[] { ' ' }, 3, StringSplitOptions.RemoveEmptyEntries);
                if (parts[0] == "status") sendStatusMessage(parts.Length > 1 ? parts[1] : "0", parts.Length > 2 ? parts[2] : "STATUS");
                else if (parts[0] == "receipt") sendReceiptCopy();
                else if (parts[0] == "drop" && link != null) link.close();
                else Log.line("-- commands: status CODE TEXT | receipt | drop | help");
                if (link != null) link.flush();
            }
        }

        private void dispatch(int type, Tlv req)
        {
            switch (type)
            {
                case 0x0001: answer(0x8001, new Body(), "user " + req.text("9F8610")); break;
                case 0x0003: dll(req); break;
                case 0x0004: closeSession(req); break;
                case 0x0005: payment(req); break;
                case 0x0007: reversal(req); break;
                case 0x0008: lastResult(); break;
                case 0x0009: answer(0x8009, new Body().h("9F8611", "00"), "menu " + req.hex("9F8624")); break;
                case 0x000E:
                    answer(0x800E, new Body().sub("BF868100", new Body().h("9F8201", gtTid[0] ?? "00000000").i("9F8202", gtStatus[0], 1)), null);
                    break;
                case 0x0011: totals(req); break;
                case 0x0013: prepareUpdate(req); break;
                case 0x0014: updateBlock(req); break;
                case 0x0015: startUpdate(); break;
                case 0x001F: reboot(req); break;
                case 0x0021: dataAcquisition(req); break;
                case 0x0022: cardInteraction(req); break;
                case 0x0027: wifi(req); break;
                case 0x0028: preAuthorization(req); break;
                case 0x0029: refund(req); break;
                case 0x0030: cancel(); break;
                case 0x0033: sendFile(req); break;
                case 0x0801:
                    customizedAmount = req.number("9F02", 0);
                    answer(0x8001, new Body(), "customized payment started, " + money(customizedAmount));
                    break;
                case 0x0802:
                    answer(0x8001, new Body(), "customized payment stopped, result " + req.integer("DF8E07", -1)
                        + (customizedAmount >= 0 ? ", " + money(customizedAmount) : ", none started"));
                    customizedAmount = -1;
                    break;
                default: Log.line("   no answer to " + type.ToString("X4")); break;
            }
        }

        /// <summary>The 0017 frame: identity, capabilities and one template per GT slot in use.</summary>
        private void sendStatus()
        {
            Body b = new Body().a("DF05", settings.softwareVersion).a("9F8636", settings.productCode)
                .a("9F8637", settings.productRelease).h("9F863D", settings.capabilities).a("DF32", settings.matricola);
            string tids = "";
            for (int i = 0; i < 5; i++)
            {
                if (gtTid[i] == null) continue;
                b.sub("BF86810" + i, new Body().h("9F8201", gtTid[i]).i("9F8202", gtStatus[i], 1).h("9F8626", settings.abilitation)
                    .n("5F2A", settings.currency, 4).n("9F1A", settings.country, 4).n("DF11", long.Parse(gtId[i]), 6));
                tids += " " + i + ":" + gtTid[i];
            }
            send(0x0017, b, "TIDs" + tids);
        }

        /// <summary>Sends a result, keeps it for 0008 and as the last receipt, then the 0017.</summary>
        private void finish(int type, Body body, string note, Receipt receipt, string tid)
        {
            if (type != 0x8011)
            {
                lastResultType = type;
                lastResultBody = body.toArray();
            }
            lastReceipt = receipt;
            lastReceiptType = type;
            lastReceiptTid = tid;
            answer(type, body, note);
        }

        private void sendStatusMessage(string code, string text)
        {
            send(0x0031, new Body().a("9F8610", "").a("9F8621", text).a("9F8644", code), code + " " + text);
        }

        /// <summary>A receipt-carrying frame while no operation runs: the host's service receipt.</summary>
        private void sendReceiptCopy()
        {
            Receipt copy = new Receipt().title("*** COPY ***");
            if (lastReceipt == null)
            {
                copy.title("TERMINAL REPORT").pair("SERIAL", settings.serial).pair("SOFTWARE", settings.softwareVersion)
                    .pair("DATE", DateTime.Now.ToString("dd/MM/yy HH:mm"));
            }
            else copy.append(lastReceipt);
            send(lastReceipt == null ? 0x8011 : lastReceiptType, new Body().h("9F8611", "00")
                .h("9F8201", lastReceipt == null ? gtTid[0] ?? "00000000" : lastReceiptTid).add("9F8613", copy.toArray()), "unsolicited receipt");
        }

        private void lastResult()
        {
            if (lastResultBody != null) send(lastResultType, new Body().raw(lastResultBody), "last result again");
            else Log.line("   no result to repeat");
            sendStatus();
        }

        private void cancel()
        {
            Pending p = pending;
            pending = null;
            Log.line(p == null ? "   nothing pending to cancel" : "   cancel ends the pending " + p.what);
            if (p != null) p.cancel();
        }

        private void hold(int type, string what, int seconds, Action complete, Action cancel)
        {
            pending = new Pending { type = type, what = what, due = DateTime.Now.AddSeconds(seconds), complete = complete, cancel = cancel };
            Log.line("   " + what + " waits up to " + seconds + " s (0030 cancels)");
        }

        // ------------------------------------------------------------------ financial operations

        private string tidOf(Tlv req)
        {
            string tid = req.hex("9F8201");
            return tid.Length > 0 ? tid : gtTid[0] ?? "00000000";
        }

        private bool knownTid(string tid)
        {
            int i = Array.IndexOf(gtTid, tid);
            return i >= 0 && gtStatus[i] >= 0x30;
        }

        /// <summary>Amount ..99 denied (05), ..98 host not reachable (0C), ..97 aborted by user (02).</summary>
        private static int amountRule(long amount)
        {
            int cents = (int)(amount % 100);
            return cents == 99 ? 0x05 : cents == 98 ? 0x0C : cents == 97 ? 0x02 : 0;
        }

        /// <summary>
        /// Picks the card the customer "presents": contactless up to 50,00 when allowed, else chip,
        /// else stripe; a debit card when debit (0x0800) is allowed and wanted. Null when the filter
        /// allows no technology.
        /// </summary>
        private Card pickCard(long filter, long amount, bool wantDebit)
        {
            int techs = filter < 0 ? 0xE000 : (int)(filter & 0xE000);
            if (techs == 0) return null;
            Card card = new Card();
            card.tech = (techs & 0x2000) != 0 && amount <= 5000 ? 0x2000 : (techs & 0x4000) != 0 ? 0x4000 : (techs & 0x8000) != 0 ? 0x8000 : 0x2000;
            card.debit = wantDebit && (filter < 0 || (filter & 0x0800) != 0);
            if (card.debit) card.tech |= 0x0800;
            // The card number is made up, not read from a card. The last four digits are (journal
            // entries × 7919 + amount) mod 10000. For example, an empty journal and 1500 cents
            // give 400000******1500.
            card.pan = (card.debit ? "670000" : "400000") + "******" + ((journal.Count * 7919 + amount) % 10000).ToString("D4");
            if ((card.tech & 0x6000) != 0) card.aid = card.debit ? "F00000000202" : "F00000000101";
            return card;
        }

        private Card cardFromPan(string panHex, string aiicHex)
        {
            string pan = panHex.TrimEnd('F');
            Card card = new Card();
            card.pan = pan.Length > 4 ? new string('*', pan.Length - 4) + pan.Substring(pan.Length - 4) : pan;
            card.debit = aiicHex.Length >= 11 && aiicHex.Substring(0, 11) == ACQUIRER_ID[1].Substring(1);
            card.tech = 0x4000 | (card.debit ? 0x0800 : 0);
            return card;
        }

        private Txn newTxn(string kind, int type, Tlv req)
        {
            Txn t = new Txn { kind = kind, type = type, tid = tidOf(req), trx = req.text("9F8617"), amount = req.number("9F02", -1), user = req.text("9F8610") };
            t.f47 = req.bytes("BF8604");
            t.f48 = req.bytes("BF8607");
            return t;
        }

        private bool valid(Txn t, Tlv req)
        {
            return knownTid(t.tid) && t.amount > 0 && req.number("5F2A", -1) == settings.currency;
        }

        private void payment(Tlv req)
        {
            Txn t = newTxn("PAYMENT", 0x8005, req);
            t.cashback = req.number("9F8635", 0);
            long filter = req.integer("9F8618", -1);
            t.online = filter < 0 || (filter & 0x0080) != 0 || (filter & 0x0040) == 0;
            t.card = pickCard(filter, t.amount, t.cashback > 0);
            t.result = valid(t, req) && t.card != null ? amountRule(t.amount) : 0x03;
            run(t);
        }

        /// <summary>Reverses the last performed payment of the TID, or (BF869002) the one the data names.</summary>
        private void reversal(Tlv req)
        {
            Txn t = newTxn("REVERSAL", 0x8007, req);
            Tlv retro = req.has("BF869002") ? req.sub("BF869002") ?? new Tlv() : null;
            long retroStan = retro == null ? -1 : retro.number("9F41", -1);
            t.amount = retro == null ? 0 : retro.number("9F02", -1);
            if (retro != null) t.kind = "RETRO REVERSAL";
            t.original = journal.FindLast(x => x.tid == t.tid && (x.kind == "PAYMENT" || x.kind == "PREAUTH_CLOSE") && x.result == 0
                && !x.reversed && (retro == null ? !x.closed : x.stan == retroStan && x.amount == t.amount));
            if (t.original != null)
            {
                t.amount = t.original.amount;
                t.cashback = t.original.cashback;
                t.card = t.original.card;
            }
            else if (retro != null) t.card = cardFromPan(retro.hex("5A"), retro.hex("9F01"));
            bool ok = retro == null ? t.original != null : t.amount > 0 && retro.text("9F868101").Length > 0;
            t.result = knownTid(t.tid) && ok ? amountRule(t.amount) : 0x03;
            run(t);
        }

        private void refund(Tlv req)
        {
            Txn t = newTxn("REFUND", 0x8029, req);
            long filter = req.integer("9F8618", -1);
            if (filter >= 0 && filter < 0x100) filter <<= 8; // a one-byte bitmap: the technology bits of the high byte
            t.card = pickCard(filter, t.amount, false);
            t.result = valid(t, req) && t.card != null ? amountRule(t.amount) : 0x03;
            run(t);
        }

        /// <summary>Optype 1 opens a pre-authorization (code PAnnnnnn), 2 adds to it, 3 closes it (up to the authorized total).</summary>
        private void preAuthorization(Tlv req)
        {
            Txn t = newTxn("PREAUTH", 0x8028, req);
            t.optype = (int)req.number("9F822F", -1);
            t.preauthCode = req.text("DF4F");
            if (t.optype == 2 || t.optype == 3)
            {
                t.kind = t.optype == 2 ? "PREAUTH_INT" : "PREAUTH_CLOSE";
                t.original = journal.FindLast(x => x.kind == "PREAUTH" && x.preauthOpen && x.tid == t.tid && x.preauthCode == t.preauthCode);
                t.card = t.original == null ? null : t.original.card;
                if (!valid(t, req) || t.original == null) t.result = 0x03;
                else t.result = t.optype == 3 && t.amount > t.original.authorized ? 0x05 : amountRule(t.amount);
            }
            else
            {
                t.card = pickCard(req.integer("9F8618", -1), t.amount, false);
                t.result = valid(t, req) && t.optype == 1 && t.card != null ? amountRule(t.amount) : 0x03;
            }
            run(t);
        }

        /// <summary>An amount ending in 96 makes the terminal wait for the card (0030 ends it with 02).</summary>
        private void run(Txn t)
        {
            if (t.result != 0 || t.amount % 100 != 96)
            {
                complete(t);
                return;
            }
            hold(t.type, t.kind.ToLowerInvariant(), settings.holdSeconds, () => complete(t), () =>
            {
                t.result = 0x02;
                complete(t);
            });
        }

        private void complete(Txn t)
        {
            stan = stan >= 999999 ? 1 : stan + 1;
            t.stan = stan;
            t.time = DateTime.Now;
            t.extTrxId = t.time.ToString("yyMMdd") + t.stan.ToString("D6");
            if (t.result == 0)
            {
                // No authorizer is asked for the approval code; it is (STAN × 7919 + amount) mod
                // 1000000. For example, STAN 3 and 1500 cents give 23757 + 1500 = 025257.
                t.approval = ((t.stan * 7919L + t.amount) % 1000000).ToString("D6");
                if (t.kind == "PREAUTH")
                {
                    t.preauthCode = "PA" + ((t.stan * 48271L + t.amount) % 1000000).ToString("D6");
                    t.authorized = t.amount;
                    t.preauthOpen = true;
                }
                else if (t.kind == "PREAUTH_INT") t.original.authorized += t.amount;
                else if (t.kind == "PREAUTH_CLOSE") t.original.preauthOpen = false;
                else if (t.original != null) t.original.reversed = true;
            }
            journal.Add(t);
            if (t.amount % 100 == 31) sendStatusMessage("31", "CARD READ " + money(t.amount));
            Receipt r = transactionReceipt(t);
            finish(t.type, resultBody(t, r), t.kind + " " + money(t.amount) + (t.cashback > 0 ? " cashback " + money(t.cashback) : "")
                + " TID " + t.tid + " STAN " + t.stan.ToString("D6") + " result " + t.result.ToString("X2") + " " + outcome(t.result)
                + (t.preauthCode.Length > 0 ? " code " + t.preauthCode : ""), r, t.tid);
            if (t.amount % 100 == 77)
                timers.Add(new Pending { what = "receipt copy", due = DateTime.Now.AddMilliseconds(500), complete = sendReceiptCopy });
        }

        /// <summary>The common result body of 8005, 8007, 8028 and 8029 with the extras of each.</summary>
        private Body resultBody(Txn t, Receipt r)
        {
            Body b = new Body().h("9F8611", t.result.ToString("X2")).h("9F861A", t.result == 0 ? "01" : "00")
                .h("9F8201", t.tid).a("9F8617", t.trx);
            string action = t.result == 0 ? "000" : t.result == 0x05 ? "116" : t.result == 0x03 ? "902" : t.result == 0x0C ? "911" : null;
            if (action != null) b.h("9F8669", action.PadLeft(4, '0'));
            b.h("9A", t.time.ToString("yyMMdd")).h("9F21", t.time.ToString("HHmmss")).n("9F41", t.stan, 6)
                .n("9F02", Math.Max(0, t.amount), 12).n("5F2A", settings.currency, 4);
            if (t.card != null)
            {
                b.h("9F8618", t.card.tech.ToString("X4")).a("5A", t.card.pan).h("9F01", ACQUIRER_ID[t.card.acquirer])
                    .a("DF38", ACQUIRER_NAME[t.card.acquirer]);
                if (t.card.aid.Length > 0) b.h("9F06", t.card.aid);
            }
            b.a("9F16", "STANDIN" + t.tid);
            if (t.result == 0) b.a("89", t.approval);
            if (t.type == 0x8005) b.n("9F8635", t.cashback, 12).h("9F8203", t.online ? "01" : "00");
            if ((t.type == 0x8005 || t.type == 0x8007) && t.f48 != null && t.f48.Length > 0) b.add("9F861D", t.f48);
            if (t.type == 0x8029 || t.type == 0x8028) b.h("9F8668", t.extTrxId).h("9F8203", "01");
            if (t.type == 0x8028)
            {
                b.n("9F822F", Math.Max(0, t.optype), 2).a("DF4F", t.preauthCode);
                byte[] add = concat(t.f47, t.f48);
                if (add.Length > 0) b.add("9F863F", add);
            }
            return b.add("9F868007", receiptDataFields(t)).add("9F8613", r.toArray());
        }

        private static byte[] concat(byte[] a, byte[] b)
        {
            MemoryStream m = new MemoryStream();
            m.Write(a ?? new byte[0]);
            m.Write(b ?? new byte[0]);
            return m.ToArray();
        }

        /// <summary>Records [id][ASCII][FF]: 0 ticket echo, 2 transaction id, 3 AID, 8 label, 9 ATC, 16 CVM.</summary>
        private static byte[] receiptDataFields(Txn t)
        {
            MemoryStream m = new MemoryStream();
            Action<int, string> record = (id, text) =>
            {
                m.WriteByte((byte)id);
                m.Write(Encoding.ASCII.GetBytes(text));
                m.WriteByte(0xFF);
            };
            if (t.trx.Length > 0) record(0, t.trx);
            record(2, t.extTrxId);
            if (t.card != null && t.card.aid.Length > 0)
            {
                record(3, t.card.aid);
                record(8, t.card.debit ? "DEBIT" : "CREDIT");
                record(9, (t.stan & 0xFFFF).ToString("X4"));
                record(16, (t.card.tech & 0x2000) != 0 ? "1F0302" : "420300");
            }
            return m.ToArray();
        }

        private Receipt transactionReceipt(Txn t)
        {
            string title = t.kind == "PAYMENT" ? "PAYMENT" : t.kind == "REFUND" ? "REFUND" : t.kind == "PREAUTH" ? "PRE-AUTHORIZATION"
                : t.kind == "PREAUTH_INT" ? "INTEGRATIVE PRE-AUTH" : t.kind == "PREAUTH_CLOSE" ? "PRE-AUTH CLOSING" : "REVERSAL";
            Receipt r = new Receipt().title(title).center("STAND-IN MERCHANT").pair("TID " + t.tid, "STAN " + t.stan.ToString("D6"))
                .pair("DATE " + t.time.ToString("dd/MM/yy"), t.time.ToString("HH:mm:ss"));
            if (t.user.Length > 0) r.line("OPERATOR " + t.user);
            if (t.card != null)
            {
                string tech = (t.card.tech & 0x2000) != 0 ? "CONTACTLESS" : (t.card.tech & 0x4000) != 0 ? "CHIP" : "STRIPE";
                r.line("CARD " + t.card.pan).pair(tech, t.card.debit ? "DEBIT" : "CREDIT").line("ACQ " + ACQUIRER_NAME[t.card.acquirer]);
            }
            r.pair("AMOUNT", money(Math.Max(0, t.amount)));
            if (t.cashback > 0) r.pair("CASHBACK", money(t.cashback)).pair("TOTAL", money(t.amount + t.cashback));
            if (t.preauthCode.Length > 0) r.pair("PRE-AUTH CODE", t.preauthCode);
            r.title(outcome(t.result));
            if (t.result == 0) r.pair("AUTH CODE", t.approval);
            if (t.result == 0 && t.card != null && (t.card.tech & 0xE000) == 0x8000) r.row(0x80, 0x10, "SIGNATURE ______________");
            return r.row(0x81, 0, "MERCHANT COPY").row(0x41, 0, "CUSTOMER COPY");
        }

        private static string outcome(int result)
        {
            return result == 0 ? "APPROVED" : result == 0x02 ? "CANCELLED" : result == 0x03 ? "NOT ALLOWED"
                : result == 0x0C ? "HOST NOT REACHABLE" : "DENIED";
        }

        private static string money(long cents)
        {
            return (cents < 0 ? "-" : "") + "EUR " + (Math.Abs(cents) / 100) + "," + (Math.Abs(cents) % 100).ToString("D2");
        }

        // ------------------------------------------------------------------ totals, close, DLL

        /// <summary>
        /// Per acquirer (amount, count): 0 payments, 2 reversals, 4 cashback, 6 tips, 8 refunds, 10
        /// to notify (offline payments the host has not seen).
        /// </summary>
        private long[,] sums(List<Txn> set)
        {
            long[,] s = new long[2, 12];
            Action<int, int, long> add = (a, column, amount) =>
            {
                s[a, column] += amount;
                s[a, column + 1]++;
            };
            foreach (Txn t in set)
            {
                if (t.card == null || t.result != 0) continue;
                int a = t.card.acquirer;
                if (t.kind == "PAYMENT" || t.kind == "PREAUTH_CLOSE")
                {
                    add(a, 0, t.amount);
                    if (t.cashback > 0) add(a, 4, t.cashback);
                    if (!t.online) add(a, 10, t.amount + t.cashback);
                }
                else if (t.kind == "REVERSAL" || t.kind == "RETRO REVERSAL") add(a, 2, t.amount + t.cashback);
                else if (t.kind == "REFUND") add(a, 8, t.amount);
            }
            return s;
        }

        private static long net(long[,] s, int a) { return s[a, 0] + s[a, 4] + s[a, 6] - s[a, 2] - s[a, 8]; }

        private List<Txn> session(string tid, bool onlineOnly)
        {
            return journal.FindAll(x => x.tid == tid && !x.closed && (!onlineOnly || x.online));
        }

        /// <summary>Optype 1 local (this session), 2 daily (today, closed sessions too), 3 host (as the host saw it).</summary>
        private void totals(Tlv req)
        {
            string tid = tidOf(req);
            int optype = (int)req.number("9F861F", -1);
            int result = knownTid(tid) && optype >= 1 && optype <= 3 ? 0 : 0x03;
            DateTime now = DateTime.Now;
            List<Txn> set = optype == 2 ? journal.FindAll(x => x.tid == tid && x.time.Date == now.Date) : session(tid, optype == 3);
            long[,] s = sums(set);
            long[,] host = sums(optype == 2 ? set.FindAll(x => x.online) : session(tid, true));
            long local = net(s, 0) + net(s, 1), remote = net(host, 0) + net(host, 1);
            string title = result != 0 ? "TOTALS" : new string[] { "", "LOCAL TOTALS", "DAILY TOTALS", "HOST TOTALS" }[optype];
            Body b = new Body().h("9F8201", tid).n("9F861F", Math.Max(0, optype), 2).h("9F8611", result.ToString("X2"))
                .h("9A", now.ToString("yyMMdd")).h("9F21", now.ToString("HHmmss"));
            Receipt r = new Receipt().title(title).pair("TID " + tid, now.ToString("dd/MM/yy HH:mm"));
            if (result == 0)
            {
                b.h("9F8614", local == remote ? "00" : "01").i("9F8615", remote, 4).i("9F8616", local, 4).n("9F8649", 2, 2)
                    .n("9F8619", local, 12).n("9F8657", local < 0 ? 1 : 0, 2).n("9F8648", s[0, 10] + s[1, 10], 12).n("9F8658", 0, 2);
                for (int a = 0; a < 2; a++)
                {
                    b.sub("BF86810" + a, new Body().h("9F8647", ACQUIRER_ID[a]).a("9F8650", ACQUIRER_NAME[a])
                        .n("9F8642", s[a, 0], 12).n("9F8653", s[a, 1], 4).n("9F8643", s[a, 2], 12).n("9F8654", s[a, 3], 4)
                        .n("9F8640", s[a, 4], 12).n("9F8651", s[a, 5], 4).n("9F8641", s[a, 6], 12).n("9F8652", s[a, 7], 4)
                        .n("9F8644", s[a, 8], 12).n("9F8655", s[a, 9], 4).n("9F8645", s[a, 10], 12).n("9F8656", s[a, 11], 4)
                        .n("9F8646", net(s, a), 12).n("9F8659", net(s, a) < 0 ? 1 : 0, 2));
                    r.line(ACQUIRER_NAME[a]).pair("PAYMENTS " + s[a, 1], money(s[a, 0])).pair("REVERSALS " + s[a, 3], money(s[a, 2]))
                        .pair("CASHBACK " + s[a, 5], money(s[a, 4])).pair("REFUNDS " + s[a, 9], money(s[a, 8]))
                        .pair("TO NOTIFY " + s[a, 11], money(s[a, 10])).pair("TOTAL", money(net(s, a)));
                }
                r.title("GRAND TOTAL").right(money(local));
            }
            else
            {
                b.h("9F8614", "04").n("9F8649", 0, 2);
                r.title(outcome(result));
            }
            finish(0x8011, b.add("9F8613", r.toArray()), title + " TID " + tid + " local " + money(local) + " host " + money(remote)
                + " result " + result.ToString("X2"), r, tid);
        }

        /// <summary>Closes the TID's session: congruent when the host saw every operation (no offline payment).</summary>
        private void closeSession(Tlv req)
        {
            string tid = tidOf(req);
            Receipt r = new Receipt().title("CLOSE SESSION").pair("TID " + tid, DateTime.Now.ToString("dd/MM/yy HH:mm"));
            Body b = new Body();
            string note = "unknown TID " + tid;
            if (!knownTid(tid))
            {
                b.h("9F8611", "03").h("9F8614", "04").i("9F8615", 0, 4).i("9F8616", 0, 4);
                r.title("UNKNOWN TID");
            }
            else
            {
                long[,] s = sums(session(tid, false)), host = sums(session(tid, true));
                long local = net(s, 0) + net(s, 1), remote = net(host, 0) + net(host, 1);
                for (int a = 0; a < 2; a++) r.line(ACQUIRER_NAME[a]).pair("OPERATIONS " + (s[a, 1] + s[a, 3] + s[a, 9]), money(net(s, a)));
                r.pair("TERMINAL", money(local)).pair("HOST", money(remote)).title(local == remote ? "TOTALS AGREE" : "TOTALS DIFFER");
                b.h("9F8611", "00").h("9F8614", local == remote ? "00" : "01").i("9F8615", remote, 4).i("9F8616", local, 4);
                journal.FindAll(x => x.tid == tid).ForEach(x => x.closed = true);
                note = "TID " + tid + " local " + money(local) + " host " + money(remote) + (local == remote ? " congruent" : " not congruent");
            }
            finish(0x8004, b.add("9F8613", r.toArray()), note, r, tid);
        }

        /// <summary>
        /// Puts the TID in the slot 9F811F names (else its own or the first free one); the 0017 then
        /// lists it. The acquirer list (9F8661) has one record a line (0A): name;id packed;TID.
        /// </summary>
        private void dll(Tlv req)
        {
            string tid = req.hex("9F8201"), gt = req.hex("DF11");
            long slotNumber = req.integer("9F811F", 0);
            Tlv conn = req.sub("FF05") ?? new Tlv();
            string address = conn.text("DF56");
            string ip = (address.Length > 15 ? address.Substring(0, 15) : address).Trim();
            string portText = address.Length > 15 ? address.Substring(15).Trim() : "";
            int port;
            int slot = slotNumber >= 1 && slotNumber <= 5 ? (int)slotNumber - 1 : Array.IndexOf(gtTid, tid);
            if (slot < 0) slot = Array.IndexOf(gtTid, null);
            int result = tid.Length != 8 || tid == "00000000" || slot < 0 ? 0x03
                : ip.Length == 0 || !int.TryParse(portText, out port) || port <= 0 || port > 65535 ? 0x0C : 0;
            if (result == 0)
            {
                for (int i = 0; i < 5; i++) if (gtTid[i] == tid) gtTid[i] = null;
                gtTid[slot] = tid;
                gtId[slot] = gt.Length > 0 && gt.Length <= 6 && Settings.isDigits(gt) ? gt.PadLeft(6, '0') : gtId[slot] ?? "000000";
                gtStatus[slot] = 0x30;
            }
            stan = stan >= 999999 ? 1 : stan + 1;
            DateTime now = DateTime.Now;
            Receipt r = new Receipt().title("PARAMETER DOWNLOAD").pair("TID " + tid, "STAN " + stan.ToString("D6"))
                .pair("DATE " + now.ToString("dd/MM/yy"), now.ToString("HH:mm:ss")).pair("GT SLOT " + slot, "GT ID " + gt)
                .line("HOST " + ip + ":" + portText).line(conn.hex("DF2A") == "050609" ? "CONNECTION SSL" : "CONNECTION TCP");
            if (req.text("9F8610").Length > 0) r.line("OPERATOR " + req.text("9F8610"));
            if (result == 0) r.line(ACQUIRER_NAME[0]).line(ACQUIRER_NAME[1]);
            r.title(result == 0 ? "DOWNLOAD OK" : outcome(result));
            MemoryStream acquirers = new MemoryStream();
            for (int a = 0; a < 2; a++)
            {
                acquirers.Write(Encoding.ASCII.GetBytes((a > 0 ? "\n" : "") + ACQUIRER_NAME[a] + ";"));
                acquirers.Write(Hex.decode(ACQUIRER_ID[a]));
                acquirers.Write(Encoding.ASCII.GetBytes(";" + tid));
            }
            Body b = new Body();
            if (tid.Length == 8) b.h("9F8201", tid);
            b.h("9F8611", result.ToString("X2")).h("9F8660", result.ToString("X2")).add("9F8661", acquirers.ToArray())
                .h("9F8662", "01").i("9F8623", req.integer("9F8623", 1), 1).h("9A", now.ToString("yyMMdd"))
                .h("9F21", now.ToString("HHmmss")).n("9F41", stan, 6).add("9F8613", r.toArray());
            finish(0x8003, b, "TID " + tid + " slot " + slot + " host " + ip + ":" + portText + " flags " + req.hex("9F8612")
                + " result " + result.ToString("X2"), r, tid);
        }

        private void reboot(Tlv req)
        {
            string mask = req.hex("9F8663");
            // Any mask with a nonzero digit gets result 00, but nothing restarts. The journal, the
            // GT slots, the Wi-Fi state and the host connection all stay as they were.
            int result = mask.Trim('0').Length > 0 ? 0 : 0x03;
            answer(0x801F, new Body().h("9F8611", result.ToString("X2")), "mask " + mask + " result " + result.ToString("X2")
                + (result == 0 ? " (restart simulated)" : ""));
        }

        // ------------------------------------------------------------------ data, card, Wi-Fi

        /// <summary>Action 1..127 gives data in format (action - 1) % 4 (string, BMP, PNG, JPG); timeout 0 gives result 4.</summary>
        private void dataAcquisition(Tlv req)
        {
            long action = req.integer("9F868005", -1), timeout = req.integer("9F8641", -1);
            int result = action <= 0 || action > 0x7F ? 1 : timeout == 0 ? 4 : 0;
            int format = result == 0 ? (int)((action - 1) % 4) : 0;
            string data = "";
            if (result == 0)
            {
                sequence++;
                // The data are generated from the action, the clock and a counter, not captured
                // from any device. Formats other than 0 carry only a short fixed prefix chosen by
                // format, followed by the action and the counter, not a complete image.
                data = format == 0 ? "ACQ" + action.ToString("D3") + "-" + DateTime.Now.ToString("yyMMddHHmmss") + "-" + sequence.ToString("D4")
                    : new string[] { "", "424D", "89504E470D0A1A0A", "FFD8FFE0" }[format] + action.ToString("X2") + sequence.ToString("X4");
            }
            answer(0x8021, new Body().a("9F868004", data).i("9F868005", Math.Max(0, action), 1).i("9F868006", result, 1)
                .a("9F8652", format.ToString()), "action " + action + " timeout " + timeout + " cancel " + req.text("9F8642")
                + " display " + req.text("9F8643") + " result " + result + " format " + format + " data " + data);
        }

        /// <summary>
        /// APDUs go to the chip (ICC option) or the SAM; reader options give a card of that kind
        /// (chip first, then contactless, then stripe); none of them waits huntingTime seconds for a
        /// card that cannot come (ATZC or 0030 ends it). A command not "AT.." gives result 1.
        /// </summary>
        private void cardInteraction(Tlv req)
        {
            string cmd = req.text("9F868020"), apdu = req.text("9F868027").Replace(" ", ""), sam = req.text("9F868050");
            long hunting = req.integer("9F868022", 0), mag = req.integer("9F868023", 0);
            long icc = req.integer("9F868024", 0), ctls = req.integer("9F868025", 0);
            // With no reader option and no APDU, no card can ever be presented. The hold always
            // ends either after huntingTime seconds with result 5, or earlier on ATZC or 0030 with
            // 46 = "1".
            if (cmd == "ATZC")
            {
                if (pending != null && pending.type == 0x8022) cancel();
                else answer(0x8022, new Body().a("9F868020", cmd).a("9F868029", "0").a("9F86803A", "0").a("9F868046", ""), "nothing to cancel");
            }
            else if (cmd.Length != 4 || !cmd.StartsWith("AT")) cardResult(cmd, 1, ' ', null, null);
            else if (apdu.Length > 0 && icc == 0 && (sam.Length == 0 || sam == "0")) cardResult(cmd, 5, ' ', null, null);
            else if (apdu.Length > 0) cardResult(cmd, 0, icc != 0 ? 'I' : ' ', apdu, null);
            else if (mag != 0 || icc != 0 || ctls != 0) cardResult(cmd, 0, icc != 0 ? 'I' : ctls != 0 ? 'C' : 'M', null, null);
            else if (hunting > 0)
                hold(0x8022, "card interaction " + cmd, (int)hunting, () => cardResult(cmd, 5, ' ', null, null), () => cardResult(cmd, 5, ' ', null, "1"));
            else cardResult(cmd, 5, ' ', null, null);
        }

        /// <summary>
        /// The 8022 answer. A card 'I' chip, 'C' contactless, 'M' stripe or ' ' none; the APDU
        /// responses go as text (45) and as bytes (47, which the host shows in hex); a cancelled
        /// interaction has 46 = "1" (the host keeps two characters of it).
        /// </summary>
        private void cardResult(string cmd, int result, char card, string apdu, string cancelled)
        {
            sequence++;
            Body b = new Body().a("9F868020", cmd);
            List<string> responses = new List<string>();
            MemoryStream raw = new MemoryStream();
            foreach (string command in (apdu ?? "").Split(new char[] { ';', ',' }, StringSplitOptions.RemoveEmptyEntries))
            {
                string one = apduResponse(command);
                if (one == "6700") result = 1;
                responses.Add(one);
                raw.Write(Hex.decode(one));
            }
            string response = string.Join(";", responses);
            b.a("9F868029", result.ToString()).a("9F86803A", card == ' ' ? "0" : "1");
            if (card == 'M')
            {
                string pan = testPan();
                string track1 = "B" + pan + "^STAND-IN/TEST CARD^3012101" + sequence.ToString("D10");
                string track2 = pan + "=3012101" + sequence.ToString("D10");
                b.a("9F86803B", track1.Length.ToString()).a("9F86803C", track1).a("9F86803D", track2.Length.ToString())
                    .a("9F86803E", track2).a("9F86803F", "0").a("9F868040", "");
            }
            b.a("9F868041", card == 'I' ? "1" : "0").a("9F868042", card == 'C' ? "1" : "0");
            string atr = "3B6500002063CB" + (sequence & 0xFFFF).ToString("X4");
            if (card == 'I') b.a("9F868043", (atr.Length / 2).ToString()).a("9F868044", atr);
            if (apdu != null) b.a("9F868045", response).add("9F868047", raw.ToArray());
            if (cancelled != null) b.a("9F868046", cancelled);
            answer(0x8022, b, cmd + " card " + (card == ' ' ? "none" : card.ToString()) + " result " + result
                + (response.Length > 0 ? " response " + response : "") + (cancelled != null ? " cancelled " + cancelled : ""));
        }

        /// <summary>SELECT gives an FCI with the selected name, GET CHALLENGE 8 bytes, READ 16 bytes, others 9000.</summary>
        private string apduResponse(string command)
        {
            if (command.Length < 8 || command.Length % 2 != 0 || !Hex.isHex(command)) return "6700";
            byte[] c = Hex.decode(command);
            if (c[1] == 0xA4 && (c.Length < 6 || c.Length < 5 + c[4])) return "6A82";
            if (c[1] == 0xA4) return "6F" + (c[4] + 2).ToString("X2") + "84" + c[4].ToString("X2") + Convert.ToHexString(c, 5, c[4]) + "9000";
            if (c[1] != 0x84 && c[1] != 0xB0 && c[1] != 0xB2) return "9000";
            byte[] data = new byte[c.Length > 4 && c[c.Length - 1] != 0 ? c[c.Length - 1] : c[1] == 0x84 ? 8 : 16];
            // The bytes are not read from a card. They come from a linear congruential sequence
            // seeded with the command's CRC32 XOR the sequence counter. The same command therefore
            // gives the same bytes within one interaction, but different bytes in the next one,
            // because cardResult advances the sequence.
            uint x = Frame.crc32(c, 0, c.Length) ^ (uint)sequence;
            for (int i = 0; i < data.Length; i++)
            {
                x = x * 1103515245 + 12345;
                data[i] = (byte)(x >> 16);
            }
            return Convert.ToHexString(data) + "9000";
        }

        /// <summary>A test card number (Luhn-valid) for the stripe tracks.</summary>
        private string testPan()
        {
            string body = "999000" + (sequence % 1000000000).ToString("D9");
            int sum = 0;
            for (int i = 0; i < body.Length; i++)
            {
                int d = (body[body.Length - 1 - i] - '0') * (i % 2 == 0 ? 2 : 1);
                sum += d > 9 ? d - 9 : d;
            }
            return body + ((10 - sum % 10) % 10);
        }

        /// <summary>
        /// 2000 scan, 8000 connect DHCP, 4000 connect static (addresses must parse), 1000
        /// disconnect, 0800 status. Only the simulated networks connect, with a password of 8 or more.
        /// </summary>
        private void wifi(Tlv req)
        {
            long option = req.integer("9F862A", -1);
            int result = 0;
            string note = option == 0x2000 ? "scan" : option == 0x0800 ? "status" : option == 0x1000 ? "disconnect" : "unknown option " + option;
            if (option == 0x8000 || option == 0x4000)
            {
                string ssid = req.text("9F861E");
                // No radio is used. Only the three fixed NETWORKS entries can be joined, and their
                // signal values never change. A scan always returns that same list.
                string ap = Array.Find(NETWORKS, n => n.Split(',')[0] == ssid);
                IPAddress parsed;
                Func<string, bool, bool> address = (tag, optional) =>
                    (optional && req.text(tag).Length == 0) || IPAddress.TryParse(req.text(tag), out parsed);
                bool addresses = option == 0x8000 || (address("9F862B", false) && address("9F862C", false) && address("9F862E", false)
                    && address("9F862D", true) && address("9F862F", true));
                result = ap == null || !addresses ? 0x03 : req.text("9F866E").Length < 8 ? 0x05 : 0;
                if (result == 0) wifiAp = ap;
                wifiConnected |= result == 0;
                note = "connect " + ssid + (option == 0x4000 ? " static " + req.text("9F862B") : " DHCP");
            }
            else if (option == 0x1000) wifiConnected = false;
            else if (option != 0x2000 && option != 0x0800) result = 0x03;
            Body b = new Body().h("9F8611", result.ToString("X2")).i("9F862A", Math.Max(0, option), 2).h("9F862D", wifiConnected ? "01" : "00");
            if (wifiConnected) b.a("9F862E", wifiAp.Replace(',', ';'));
            if (option == 0x2000) b.a("9F862F", string.Join(";", NETWORKS));
            answer(0x8027, b, note + " result " + result.ToString("X2") + (wifiConnected ? " connected to " + wifiAp : " not connected"));
        }

        // ------------------------------------------------------------------ file transfers

        /// <summary>
        /// 0033 packets are put together by offset. Errors: 1 no name, 3 too large, 4 bad type, 5 no
        /// owner for an APK, 8 offset or size mismatch. Fast mode answers only the last packet (or an
        /// error).
        /// </summary>
        private void sendFile(Tlv req)
        {
            string nameText = req.text("9F868010"), owner = req.text("9F868012");
            long type = req.integer("9F868011", -1), size = req.integer("9F8632", -1), offset = req.integer("9F863F", -1);
            byte[] data = req.bytes("9F8633") ?? new byte[0];
            bool last = req.integer("9F8634", 0) == 1, fast = req.integer("9F868014", 0) == 1;
            if (offset == 0)
            {
                file = new MemoryStream();
                fileName = nameText;
                fileSize = size;
            }
            int error = file == null || fileName != nameText || fileSize != size ? 8 : nameText.Length == 0 ? 1
                : type != 0 && type != 1 && type != 2 && type != 16 && type != 17 ? 4 : type == 1 && owner.Length == 0 ? 5
                : size < 0 || size > 64L * 1024 * 1024 ? 3
                : offset != file.Length || file.Length + data.Length > size || (last && file.Length + data.Length != size) ? 8 : 0;
            string where = nameText + " offset " + offset + " +" + data.Length + " of " + size;
            if (error == 0) file.Write(data);
            if (error != 0 || last)
            {
                byte[] all = error == 0 ? file.ToArray() : new byte[0];
                file = null;
                answer(0x8033, new Body().h("9F8611", error.ToString("X2")), error != 0 ? where + " error " + error
                    : "file " + nameText + " type " + type + " owner " + owner + " " + all.Length + " bytes crc "
                    + Frame.crc32(all, 0, all.Length).ToString("X8") + (fast ? " (fast)" : ""));
            }
            else if (!fast) send(0x8033, new Body().h("9F8611", "00"), where);
            else Log.line("   " + where + " (fast: no answer)");
        }

        /// <summary>
        /// 0013: local kit (0014 blocks follow), PDM (0x40000000) or TMS (0x20000000 external,
        /// 0x10000000 over the terminal's Wi-Fi, which must be connected); 0x80000000 = asynchronous.
        /// </summary>
        private void prepareUpdate(Tlv req)
        {
            uint options = (uint)req.integer("9F863E", 0);
            updateSize = req.integer("9F8632", 0);
            updateKit = (options & 0x70000000u) == 0 ? new MemoryStream() : null;
            string ip = req.text("9F864F");
            int port;
            bool reachable = (options & 0x20000000u) != 0 || wifiConnected;
            int result;
            string note;
            if ((options & 0x30000000u) != 0)
            {
                result = ip.Length > 0 && int.TryParse(req.text("9F865F"), out port) && port > 0 && reachable && (req.integer("9F8639", 0) & 0xC000) != 0 ? 0 : 1;
                note = "TMS " + ip + ":" + req.text("9F865F") + ((options & 0x10000000u) != 0 ? " over Wi-Fi" : "") + (reachable ? "" : " (Wi-Fi not connected)");
            }
            else
            {
                result = updateSize > 0 && updateSize <= 256L * 1024 * 1024 ? 0 : 1;
                note = ((options & 0x40000000u) != 0 ? "PDM" : "local") + " kit of " + updateSize + " bytes";
            }
            updatePrepared = result == 0;
            send(0x8013, new Body().h("9F8611", result.ToString("X2")), note + " \"" + req.text("9F8621") + "\" options "
                + options.ToString("X8") + " result " + result.ToString("X2"));
            if (result != 0) sendStatus();
        }

        private void updateBlock(Tlv req)
        {
            byte[] data = req.bytes("9F8633") ?? new byte[0];
            long offset = req.integer("9F863F", -1);
            bool ok = updatePrepared && updateKit != null && offset == updateKit.Length && updateKit.Length + data.Length <= updateSize;
            if (ok) updateKit.Write(data);
            updatePrepared = ok;
            send(0x8014, new Body().h("9F8611", ok ? "00" : "01"), "offset " + offset + " +" + data.Length + " last "
                + req.integer("9F8634", 0) + " result " + (ok ? "00" : "01"));
            if (!ok) sendStatus();
        }

        private void startUpdate()
        {
            // A result of 00 installs nothing. A local kit is only checksummed for the log and
            // then dropped, and a TMS or PDM update is accepted without any server being
            // contacted.
            int result = updatePrepared && (updateKit == null || updateKit.Length == updateSize) ? 0 : 1;
            byte[] kit = updateKit == null ? null : updateKit.ToArray();
            string note = kit == null ? "remote update" : "local kit " + kit.Length + " of " + updateSize + " bytes crc "
                + Frame.crc32(kit, 0, kit.Length).ToString("X8");
            updatePrepared = false;
            updateKit = null;
            answer(0x8015, new Body().h("9F8611", result.ToString("X2")), note + " result " + result.ToString("X2")
                + (result == 0 ? " (installed, simulated)" : ""));
        }
    }

    /// <summary>
    /// Receipt rows: 4 attribute bytes, text, 0x0A. Byte 0: 08 double height, 20 compressed, 01
    /// centre, 02 right, C0 = 00 both copies, 40 customer, 80 merchant. Byte 1: 10 signature.
    /// </summary>
    public class Receipt
    {
        private MemoryStream data = new MemoryStream();

        public Receipt row(int attribute0, int attribute1, string text)
        {
            data.Write(new byte[] { (byte)attribute0, (byte)attribute1, 0, 0 });
            data.Write(Encoding.UTF8.GetBytes(text.Replace('\n', ' ')));
            data.WriteByte(0x0A);
            return this;
        }

        public Receipt title(string text) { return row(0x09, 0, text); }
        public Receipt center(string text) { return row(0x01, 0, text); }
        public Receipt right(string text) { return row(0x02, 0, text); }
        public Receipt line(string text) { return row(0, 0, text); }

        /// <summary>Left and right text on one 24-column row.</summary>
        public Receipt pair(string left, string right)
        {
            return row(0, 0, left + new string(' ', Math.Max(1, 24 - left.Length - right.Length)) + right);
        }

        public Receipt append(Receipt other)
        {
            data.Write(other.toArray());
            return this;
        }

        public byte[] toArray() { return data.ToArray(); }
    }
}
