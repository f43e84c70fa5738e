/*
 * Tests that decimalizeIpAddress rewrites a dotted IPv4 string with leading zeros removed from
 * each octet.
 */
using Microsoft.VisualStudio.TestTools.UnitTesting;
using MPos.ConnectionLayer.Common;

namespace ConnectionLayerUnitTest.Common {
    
    [TestClass]
    public class IpUtilityTest {
        [TestMethod]
        public void testDecimalizeIpAddress() {
            Assert.AreEqual("1.2.3.4", 
                            IpUtility.decimalizeIpAddress("001.02.3.4"));
        }
        [TestMethod]
        public void testDecimalizeIpAddressWithAZeroOctet() {
            // An octet made only of zeros collapses to a single 0 rather than vanishing.
            Assert.AreEqual("1.0.3.4", IpUtility.decimalizeIpAddress("1.000.3.4"));
            Assert.AreEqual("1.0.3.4", IpUtility.decimalizeIpAddress("1.00.3.4"));
            Assert.AreEqual("1.0.3.4", IpUtility.decimalizeIpAddress("1.0.3.4"));
        }
    }
}
