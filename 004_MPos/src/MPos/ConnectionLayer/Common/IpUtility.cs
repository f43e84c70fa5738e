/*
 * Strips leading zeros from each dot-separated part of an address string and joins the parts back
 * with dots, so "010.000.001" becomes "10.0.1".
 */
using System;

namespace MPos.ConnectionLayer.Common
{
    public class IpUtility
    {
        public static String decimalizeIpAddress(String ipAddress)
        {
            String decimalizedIpAddress = "";

            String[] ipAddressComponents = ipAddress.Split(new char[] { '.' });

            for (int index = 0; index < ipAddressComponents.Length; index++)
            {
                String ipAddressComponent = ipAddressComponents[index];

                decimalizedIpAddress += ipAddressComponent.Substring(findFirstMeaningfulDigit(ipAddressComponent));
                if (index < ipAddressComponents.Length - 1)
                {
                    decimalizedIpAddress += ".";
                }
            }

            return decimalizedIpAddress;
        }

        /// <summary>
        /// Returns the index of the first non-'0' character. An all-zero part returns its last
        /// index, so a single "0" is kept.
        /// </summary>
        private static int findFirstMeaningfulDigit(String octect)
        {
            int meaningfulDigitIndex = octect.Length - 1;

            for (int i = 0; i < octect.Length; i++)
            {
                if (octect[i] != '0')
                {
                    meaningfulDigitIndex = i;
                    break;
                }
            }

            return meaningfulDigitIndex;
        }
    }
}
