/*
 * Declares the managed entry points into a native point-of-sale adapter library through P/Invoke,
 * and registers a resolver so that library can also be found outside Windows. Every method is an
 * internal static extern that names "MobilePosAdapterCLib.dll", so only this assembly can call the
 * native code directly. Text goes to native code as string parameters and comes back either
 * through caller-supplied byte buffers or as raw pointers from the get*Result functions. The
 * static constructor runs before the first native call through this class, so the library name is
 * resolved before any entry point is bound.
 */
using System;
using System.Runtime.InteropServices;
using Connection.Layer.Csharp.Lib.src.Model;

namespace Connection.Layer.Csharp.Lib
{
	/// <summary>
	/// Holds no state of its own; each member forwards straight to the native export with the same
	/// name, and any per-session state lives on the native side.
	/// </summary>
	public class JalreraCLibInterop
	{
		/// <summary>
		/// Outside Windows the library is libMobilePosAdapterCLib.so beside this assembly, a name the
		/// runtime does not derive from "MobilePosAdapterCLib.dll" by itself.
		/// </summary>
		static JalreraCLibInterop()
		{
			// The resolver applies to every DllImport in this assembly, not only this class.
			// Returning IntPtr.Zero hands the name back to the runtime's default probing, so
			// Windows still loads the .dll by its declared name. Only one resolver can be set per
			// assembly, and a second SetDllImportResolver call for it throws
			// InvalidOperationException; the static constructor runs once, so this line runs once
			// too.
			NativeLibrary.SetDllImportResolver(typeof(JalreraCLibInterop).Assembly, (libraryName, assembly, searchPath) =>
				libraryName == "MobilePosAdapterCLib.dll" && !OperatingSystem.IsWindows()
					? NativeLibrary.Load("libMobilePosAdapterCLib.so", assembly, DllImportSearchPath.AssemblyDirectory)
					: IntPtr.Zero);
		}

		[DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
		internal static extern void MobilePosAdapter_reboot();


		[DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
		internal static extern void MobilePosAdapter_startup();

		[DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
		internal static extern void MobilePosAdapter_shutdown();

		/// <summary>
		/// With no CharSet set, string parameters use the default CharSet.Ansi and reach native
		/// code as null-terminated narrow strings. The marshalled copy lives only for the duration
		/// of the call.
		/// </summary>
		[DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
		internal static extern void MobilePosAdapter_setUserID([In] string userId);

		/// <summary>
		/// Int results from these exports are returned as is; nothing in this class interprets
		/// them.
		/// </summary>
		[DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
		internal static extern int MobilePosAdapter_isStartedUp();

		[DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
		internal static extern int MobilePosAdapter_connectPos(int deviceIdentifier);

		[DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
		internal static extern int MobilePosAdapter_getEvent();

		[DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
		internal static extern void MobilePosAdapter_disconnectPos();

		[DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
		internal static extern int MobilePosAdapter_getCurrentPos();

		/// <summary>
		/// A byte[] is blittable, so it is pinned and native code writes straight into it. No
		/// length is passed, so the caller must allocate a buffer large enough for whatever the
		/// native side writes. Helper.BytesToString turns such a buffer into text and stops at the
		/// first zero byte, or uses the whole array if there is none.
		/// </summary>
		[DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
		internal static extern void MobilePosAdapter_getSoftwareVersion([Out] byte[] softwareVersion);

		[DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
		internal static extern void MobilePosAdapter_getPosSoftwareVersion([Out] byte[] posSoftwareVersion);

		/// <summary>
		/// The caller supplies the PosInfo instance; [Out] asks the marshaller to copy native data
		/// back into it after the call.
		/// </summary>
		[DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
		internal static extern void MobilePosAdapter_getPosInfo([Out] PosInfo posInfo);

		/// <summary>
		/// The return is read as a 64-bit integer. The TID text is written into the caller's
		/// buffer, under the same sizing rule as the other byte[] outputs.
		/// </summary>
		[DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
		internal static extern long MobilePosAdapter_getTIDAbilitation([Out] byte[] tid);

		[DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
		internal static extern int MobilePosAdapter_getPosStatus();

		[DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
		internal static extern void MobilePosAdapter_getPosId([Out] byte[] posId);

		[DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
		internal static extern void MobilePosAdapter_getTerminalId([Out] byte[] terminalId);

		/// <summary>
		/// This declaration and the get*Result imports further down have no CallingConvention, so
		/// they use the default Winapi convention. That is stdcall on 32-bit Windows and the
		/// platform default elsewhere.
		/// </summary>
		[DllImport("MobilePosAdapterCLib.dll")]
		internal static extern IntPtr MobilePosAdapter_getTransactionResult();

		/// <summary>
		/// The call returns void, so any outcome has to be fetched through another export.
		/// </summary>
		[DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
		internal static extern void MobilePosAdapter_payment(string terminalId, int amount, string idtrx, int onlineFlag, string addDataField47, string addDataField48);

		/// <summary>
		/// This call takes two separate amounts, amount and cashbackAmount.
		/// </summary>
		[DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
		internal static extern void MobilePosAdapter_cashback(string terminalId, int amount, int cashbackAmount, string idtrx, string payTechFilter, string addDataField47, string addDataField48);

		[DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
		internal static extern void MobilePosAdapter_refund(string terminalId, int amount, string idtrx);

		[DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
		internal static extern void MobilePosAdapter_preAuthorization(string terminalId, int amount, string idtrx, string addDataField47, string addDataField48);

		[DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
		internal static extern void MobilePosAdapter_integrativeAuthorization(string terminalId, int amount, string idtrx, string preAuthorizationCode, string addDataField47, string addDataField48);

		[DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
		internal static extern void MobilePosAdapter_closePreAuthorization(string terminalId, int amount, string idtrx, string preAuthorizationCode, string addDataField47, string addDataField48);

		[DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
		internal static extern void MobilePosAdapter_hostTotals(string terminalId);

		[DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
		internal static extern void MobilePosAdapter_localTotals(string terminalId);

		[DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
		internal static extern void MobilePosAdapter_dailyTotals(string terminalId);

		/// <summary>
		/// The request object is marshalled according to the layout declared on
		/// DataAcquisitionRequest, so that layout must match the native structure field for field.
		/// </summary>
		[DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
		internal static extern void MobilePosAdapter_dataAcquisition(DataAcquisitionRequest dataAcquisitionRequest);

        [DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
        internal static extern void MobilePosAdapter_cardInteraction(string cardInteractionCommand);

        /// <summary>
        /// The command can be sent in two forms: a single string through cardInteraction above, or
        /// a structured CardInteractionRequest here.
        /// </summary>
        [DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
        internal static extern void MobilePosAdapter_cardInteractionRequest(CardInteractionRequest cardInteractionRequest);

        /// <summary>
        /// An IntPtr return leaves the memory to native code. The marshaller neither copies nor
        /// frees it, so the caller must decode it, for example with the Marshal class, and must not
        /// release it from managed code.
        /// </summary>
        [DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
        internal static extern IntPtr MobilePosAdapter_getDataAcquisitionResult();

		[DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
		internal static extern IntPtr MobilePosAdapter_getPosWifiOpResult();

		[DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
		internal static extern IntPtr MobilePosAdapter_getStatusMessageResult();

		[DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
		internal static extern IntPtr MobilePosAdapter_getCardInteractionResult();
		/// <summary>
		/// Same kind of pointer result as getCardInteractionResult, exposed through a separate
		/// export whose name marks it as ASCII.
		/// </summary>
		[DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
		internal static extern IntPtr MobilePosAdapter_getCardInteractionResultAscii();

		

		/// <summary>
		/// opOptions is passed through unchanged as an int. The PosWifiAPconn layout must match
		/// what the native side expects.
		/// </summary>
		[DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
		internal static extern void MobilePosAdapter_posWiFiOpReq(int opOptions, PosWifiAPconn posWifiAPconn);
		[DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
		internal static extern void MobilePosAdapter_sendFileRequestToPos(string filePath, int fileType, string fileOwner);

		[DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
		internal static extern void MobilePosAdapter_customizedPayment(int amount, string idtrx);

		[DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
		internal static extern void MobilePosAdapter_onCustomizedPaymentStarted(int amount);

		[DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
		internal static extern void MobilePosAdapter_onCustomizedPaymentStopped(int result);

		[DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
		internal static extern void MobilePosAdapter_reversePaymentExt(string terminalId, string paymentIdTrx, string idtrx, string field47, string field48);

		[DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
		internal static extern void MobilePosAdapter_reversePayment(string terminalId, string paymentIdTrx, string idtrx);

		/// <summary>
		/// RetroactiveReversalData is marshalled by its declared layout. The string arguments on
		/// either side follow the same ANSI rule as the other exports.
		/// </summary>
		[DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
		internal static extern void MobilePosAdapter_reverseReactivePayment(string terminalId, string paymentIdTrx, string idtrx, RetroactiveReversalData data, string field47, string field48);

		/// <summary>
		/// The tidFlags string is forwarded unchanged, and BankHost is marshalled by its declared
		/// layout.
		/// </summary>
		[DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
		internal static extern void MobilePosAdapter_dll(string terminalId, BankHost bankHost, string idtrx, string tidFlags);

		[DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
		internal static extern void MobilePosAdapter_cancelTransaction();

		[DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
		internal static extern void MobilePosAdapter_closeSession(string terminalId);

	[DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
	internal static extern IntPtr MobilePosAdapter_getLastTransactionResult();
	
	[DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
	internal static extern void MobilePosAdapter_posSoftwareUpdate(string updateKitFilename);
	
	/// <summary>
	/// TmsHost is marshalled by its declared layout, and updateOpt is an int forwarded unchanged.
	/// </summary>
	[DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
	internal static extern void MobilePosAdapter_posSoftwareUpdateReq(string msgToShow, int updateOpt, TmsHost tmsHost);
	
	[DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
	internal static extern IntPtr MobilePosAdapter_posGetSoftwareUpdateInfo();
	
	[DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
	internal static extern void MobilePosAdapter_posSoftwareUpdatePDM(string updateKitFilename, string msgToShow, int updateOpt);
	
	[DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
	internal static extern void MobilePosAdapter_showPosMenu();

	[DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
	internal static extern int MobilePosAdapter_getConnectionError();

	/// <summary>
	/// Besides filling the caller's Receipt through [Out], this export returns an int, which is
	/// passed back unread.
	/// </summary>
	[DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
	internal static extern int MobilePosAdapter_getServiceOperationReceipt([Out] Receipt receipt);
	
	[DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
	internal static extern int MobilePosAdapter_getPosSoftwareUpdateResult();
	
    /// <summary>
    /// Reboot is triggered by MobilePosAdapter_reboot, which returns void; this pointer export is
    /// the separate way to read a result afterwards.
    /// </summary>
    [DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
    internal static extern IntPtr MobilePosAdapter_getRebootResult();

	[DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
	internal static extern IntPtr MobilePosAdapter_getRefundResult();

	[DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
	internal static extern IntPtr MobilePosAdapter_getDllResult();

	/// <summary>
	/// Like getTransactionResult, these result getters use the default convention, not the explicit
	/// Cdecl used by most of the other imports.
	/// </summary>
	[DllImport("MobilePosAdapterCLib.dll")]
	internal static extern IntPtr MobilePosAdapter_getPaymentResult();

	[DllImport("MobilePosAdapterCLib.dll")]
	internal static extern IntPtr MobilePosAdapter_getPreAuthorizationResult();

	[DllImport("MobilePosAdapterCLib.dll")]
	internal static extern IntPtr MobilePosAdapter_getReversalResult();

	[DllImport("MobilePosAdapterCLib.dll")]
	internal static extern IntPtr MobilePosAdapter_getTotalResult();

	[DllImport("MobilePosAdapterCLib.dll")]
	internal static extern IntPtr MobilePosAdapter_getCloseSessionResult();


	

		/// <summary>
		/// Takes the same arguments as MobilePosAdapter_payment, minus onlineFlag, plus a
		/// payTechFilter string that is passed through unchanged.
		/// </summary>
		[DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
		internal static extern void MobilePosAdapter_paymentWithFilter(string terminalId, int amount, string idtrx, string payTechFilter, string addDataField47, string addDataField48);

		[DllImport("MobilePosAdapterCLib.dll", CallingConvention = CallingConvention.Cdecl)]
		internal static extern void MobilePosAdapter_billPayment(string terminalId, int amount, string idtrx, string addDataField47, string addDataField48);

		
	}
}
