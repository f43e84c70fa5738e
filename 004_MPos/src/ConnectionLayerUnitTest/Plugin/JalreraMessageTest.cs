/*
 * Checks how JalreraMessage reads integer subfields of an acquirer: a set value is parsed, while
 * an empty value and a missing field both come back as 0.
 */
using System.Collections.Generic;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using MPos.ConnectionLayer.Plugin;

namespace ConnectionLayerUnitTest.Plugin
{
    [TestClass]
    public class JalreraMessageTest
    {
        [TestMethod]
        public void testIntegerSubFieldOfAnAcquirer()
        {
            // a totals acquirer that reports its payments and leaves out its tips
            JalreraMessage message = new JalreraMessage();
            List<Dictionary<string, string>> acquirer = new List<Dictionary<string, string>>();
            message.addStringFieldValueInSubField(acquirer, "paymentsNumber", "12");
            // An empty string must give 0, not a parse error.
            message.addStringFieldValueInSubField(acquirer, "tipCreditPaymentNumber", "");
            message.addAcqStruct(acquirer, "0");
            Assert.AreEqual(12, message.getIntegerFieldValueFromArray("0", "paymentsNumber", 10));
            Assert.AreEqual(0, message.getIntegerFieldValueFromArray("0", "tipCreditPaymentNumber", 10));
            // refundCreditNumber was never added, so this expects the default 0 rather than an
            // exception.
            Assert.AreEqual(0, message.getIntegerFieldValueFromArray("0", "refundCreditNumber", 10));
        }
    }
}
