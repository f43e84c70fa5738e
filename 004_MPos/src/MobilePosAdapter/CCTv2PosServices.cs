/*
 * Shared codes for the adapter. StaticStatus holds a single process-wide static flag, and the
 * enums cover results and formats for card interaction, data acquisition and Wi-Fi requests.
 * TlvTags holds multi-byte BER tags packed into ints.
 */
using MPos.ConnectionLayer.Ber;
using System;

namespace MobilePosAdapter
{
    public static class StaticStatus
    {
        public static Boolean noLogCardIntercation;
    }
    public enum CardInteractionResultCode
    {
        RESULT_CARD_EXCECUTION_SUCCESS = 0,
        RESULT_CARD_ERROR_FORMAT = 1,
        RESULT_CARD_PAYMENT_CARD_DETECTED = 2,
        RESULT_POS_COMMUNICATION_ERROR = 3,
        RESULT_POS_BUSY = 4,
        RESULT_CARD_NOT_PRESENT = 5,
        RESULT_CARD_SAM_NOT_ACTIVE = 6,
        RESULT_CARD_ERROR = 7,
    }

    public enum DataAcquisitionFormatCode
    {
        STRING = 0,
        PICTURE_BMP = 1,
        PICTURE_PNG = 2,
        PICTURE_JPG = 3
    }

    public enum DataAcquisitionResultCode
    {
        RESULT_DATA_ACQUISITION_SUCCESS = 0,
        RESULT_OPERATION_NOT_ALLOWED = 1,
        RESULT_HARDWARE_ERROR = 2,
        RESULT_GENERIC_ERROR = 3,
        RESULT_TIMEOUT = 4,
        RESULT_CANCELLED_BY_USER = 5,
    }

    public enum PosWifiOpReqCode
    {
        POS_WIFI_UNDEF_OP_REQ = 0,
        POS_WIFI_SCAN_OP_REQ = 1,
        POS_WIFI_CONN_OP_REQ = 2,
        POS_WIFI_DISCONN_OP_REQ = 3,
        POS_WIFI_STATUS_OP_REQ = 4
    }

    public enum PosWifiOpReqResultStatusCode
    {
        POS_WIFI_OP_RESULT_STATUS_DISCONNECTED = 0,
        POS_WIFI_OP_RESULT_STATUS_CONNECTED = 1,
    }

    /// <summary>
    /// 0x9F861F stands for tag bytes 9F 86 1F as BerTlv.parseTag reads them. 0x00DF32 is the
    /// two-byte tag DF 32, since 0xDF has all five low bits set and 0x32 has no continuation bit.
    /// lookForTag needs these values as byte arrays.
    /// </summary>
    public enum TlvTags
    {
        totalsType = 0x9F861F,
        totalsResult = 0x9F8614,
        totalsRemote = 0x9F8615,
        totalsLocal = 0x9F8616,

        matricolaTerminale = 0x00DF32,

        /*
        DataAcquisition_CCTv2
        */
        optypeBitmap = 0x9F8363,
        imageFileSize = 0x9F8364,
        imgID = 0x9F8365,		
		visualizationTime = 0x9F8666,
		codeAction = 0x9F8667,
        extTrxId = 0x9F8668
    }
}
