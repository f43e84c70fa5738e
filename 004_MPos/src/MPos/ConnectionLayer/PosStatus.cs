/*
 * Wraps one PosStatusCode, which holds the enum's zero value until setPosStatusCode is called.
 */
namespace MPos.ConnectionLayer
{
	public class PosStatus
	{
		private PosStatusCode posStatusCode;

		public void setPosStatusCode(PosStatusCode posStatusCode)
		{
			this.posStatusCode = posStatusCode;
		}

		public PosStatusCode getPosStatusCode()
		{
			return posStatusCode;
		}
	}
}
