/*
 * Holds a data acquisition reply as private fields behind Set/Get pairs that store and return
 * values unchanged, without checks.
 */
namespace MPos.ConnectionLayer
{
    /// <summary>
    /// What the terminal acquired: the data, the action asked, the result code and the data format.
    /// </summary>
    public class DataAcquisitionResult
    {
        /// <summary>
        /// Stays null until SetData runs, while the numeric fields stay 0.
        /// </summary>
        private string data;
        private int actionValue;
        private int result;
        private int dataAcquisitionFormatCode;

        public void SetData(string data)
        {
            this.data = data;
        }

        public string GetData()
        {
            return data;
        }

        public void SetActionValue(int actionValue)
        {
            this.actionValue = actionValue;
        }

        public int GetActionValue()
        {
            return actionValue;
        }

        /// <summary>
        /// Any int is stored, and the result code is not interpreted here.
        /// </summary>
        public void SetResult(int result)
        {
            this.result = result;
        }

        public int GetResult()
        {
            return result;
        }

        /// <summary>
        /// The format code is stored as given, and nothing here checks it against actionValue or
        /// data.
        /// </summary>
        public void SetDataAcquisitionFormatCode(int dataAcquisitionFormatCode)
        {
            this.dataAcquisitionFormatCode = dataAcquisitionFormatCode;
        }

        public int GetDataAcquisitionFormatCode()
        {
            return dataAcquisitionFormatCode;
        }
    }
}
