/*
 * Plain holder for terminal identity data: release and product strings, a capabilities bitmap and
 * a list of TidInfo entries. Setters store values unchanged. The list starts empty, grows through
 * addTidInfoObjInList and can be replaced wholesale by setTidInfoList.
 */
using System.Collections.Generic;

namespace MPos.ConnectionLayer {
    public class PosInfo {
        private string softwareRelease;
        private string productCode;
        private string productRelease;
        private string matricola;
        /// <summary>
        /// Kept as a raw long; this class defines no bit meanings and does no masking.
        /// </summary>
        private long capabilitiesBitmap;
        /// <summary>
        /// Public and returned by reference from getTidInfoList, so callers can change it directly;
        /// if setTidInfoList stores null, a later addTidInfoObjInList throws
        /// NullReferenceException.
        /// </summary>
        public List<TidInfo> tidInfoList = new List<TidInfo>();

        public string getSoftwareRelease() {
            return softwareRelease;
        }

        public void setSoftwareRelease(string softwareRelease) {
            this.softwareRelease = softwareRelease;
        }

        public string getProductCode() {
            return productCode;
        }

        public void setProductCode(string productCode) {
            this.productCode = productCode;
        }

        public string getProductRelease() {
            return productRelease;
        }

        public void setProductRelease(string productRelease) {
            this.productRelease = productRelease;
        }

        public string getMatricola() {
            return matricola;
        }

        public void setMatricola(string matricola) {
            this.matricola = matricola;
        }

        public long getCapabilitiesBitmap() {
            return capabilitiesBitmap;
        }

        public void setCapabilitiesBitmap(long capabilitiesBitmap) {
            this.capabilitiesBitmap = capabilitiesBitmap;
        }

        public List<TidInfo> getTidInfoList() {
            return tidInfoList;
        }

        public void setTidInfoList(List<TidInfo> tidInfoList) {
            this.tidInfoList = tidInfoList;
        }

        public void addTidInfoObjInList(TidInfo tidInfo) {
            tidInfoList.Add(tidInfo);
        }
    }
}
