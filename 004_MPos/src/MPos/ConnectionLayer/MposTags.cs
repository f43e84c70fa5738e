/*
 * Integer code sets used by the connection layer for card and technology types, session and
 * transaction results, connection errors, device and host connection kinds, POS statuses,
 * operation types and adapter events. Most enums give explicit values, so each member's number
 * stays fixed whatever its position. MobilePosAdapterEvent is the exception: only its first two
 * members are numbered and the rest count up from there. Codes with the same name in different
 * enums need not share a value.
 */
namespace MPos.ConnectionLayer
{
    public enum CardTypeCode
    {
        CARD_TYPE_PAGOBANCOMAT = 1,
        CARD_TYPE_CREDIT = 2
    }

    public enum CloseSessionResultCode
    {
        CLOSE_SESSION_RESULT_SUCCESS_CONGRUENT_TOTALS = 0,
        CLOSE_SESSION_RESULT_SUCCESS_NOT_CONGRUENT_TOTALS = 1,
        CLOSE_SESSION_RESULT_FAILED = 2,
        CLOSE_SESSION_RESULT_NOT_OPERATIVE_TERMINALID = 3,
        CLOSE_SESSION_RESULT_UNKNOWN_TERMINALID = 4
    }

    public enum ConnectionErrorCode
    {
        CONNECTION_ERROR_INTERFACE_NOT_ENABLED = 1,
        CONNECTION_ERROR_DEVICE_NOT_PAIRED = 2,
        CONNECTION_ERROR_SERVICE_NOT_FOUND = 3,
        /// <summary>
        /// Declared last but holds 0; the order of declaration does not change these values.
        /// </summary>
        CONNECTION_ERROR_SERVICE_NONE = 0,
    }

    public enum DeviceType
    {
        DEVICE_TYPE_STUB = 0,
        DEVICE_TYPE_JALRERA_D200 = 1,
    }

    public enum HostConnectionType
    {
        HOST_CONNECTION_TYPE_TCP = 0,
        HOST_CONNECTION_TYPE_SSL = 1,
    }

    public enum HostTransportProtocol
    {
        HOST_TRANSPORT_PROTOCOL_BT = 0,
        HOST_TRANSPORT_PROTOCOL_IP_HEADER = 1,
        HOST_TRANSPORT_PROTOCOL_NONE = 2,
    }

    /// <summary>
    /// Starts at 0, unlike PosSoftwareUpdateResultCode, which starts at 1.
    /// </summary>
    public enum ImgShowResultCode
    {
        POS_IMG_SHOW_RESULT_PERFORMED = 0,
        POS_IMG_SHOW__RESULT_FAILED = 1,
    }

    public enum MobilePosAdapterEvent
    {
        MOBILE_POS_ADAPTER_EVENT_NONE = 0,
        MOBILE_POS_ADAPTER_EVENT_STARTED = 1,
        /// <summary>
        /// From here the values count up from 1: STOPPED is 2 and REBOOTCOMPLETED is 20, so
        /// inserting a member shifts every later value.
        /// </summary>
        MOBILE_POS_ADAPTER_EVENT_STOPPED,
        MOBILE_POS_ADAPTER_EVENT_POSCONNECTION,
        MOBILE_POS_ADAPTER_EVENT_CONNECTIONERROR,
        MOBILE_POS_ADAPTER_EVENT_STATUSCHANGED,
        MOBILE_POS_ADAPTER_EVENT_DLLCOMPLETED,
        MOBILE_POS_ADAPTER_EVENT_PAYMENTCOMPLETED,
        MOBILE_POS_ADAPTER_EVENT_REVERSALCOMPLETED,
        MOBILE_POS_ADAPTER_EVENT_RECEIPTRECEPTION,
        MOBILE_POS_ADAPTER_EVENT_POSSOFTWAREUPDATECOMPLETED,
        MOBILE_POS_ADAPTER_EVENT_CLOSESESSIONCOMPLETED,
        MOBILE_POS_ADAPTER_EVENT_REFUNDCOMPLETED,
        MOBILE_POS_ADAPTER_EVENT_PREAUTHORIZATIONDCOMPLETED,
        MOBILE_POS_ADAPTER_EVENT_DATAACQUISTIONCOMPLETED,
        MOBILE_POS_ADAPTER_EVENT_CARDINTERACTIONCOMPLETED,
        MOBILE_POS_ADAPTER_EVENT_POSWIFIOPREQCOMPLETED,
        MOBILE_POS_ADAPTER_EVENT_SENDFILETOPOSCOMPLETED,
        MOBILE_POS_ADAPTER_EVENT_TOTALCOMPLETED,
        MOBILE_POS_ADAPTER_EVENT_STATUSMESSAGERECEIVED,
        MOBILE_POS_ADAPTER_EVENT_REBOOTCOMPLETED,

        ON_RECEIPT_RECEPTION_EVENT,

        /// <summary>
        /// Equals 22, the number of members declared before it, so new events belong above it to
        /// keep that count.
        /// </summary>
        MOBILE_POS_ADAPTER_EVENT_TOTEVENTNUM,
    }
    

    public enum OperationType
    {
        OPERATION_TYPE_DLL = 1,
        OPERATION_TYPE_PAYMENT = 2,
        OPERATION_TYPE_CLOSESESSION = 3,
        OPERATION_TYPE_REVERSAL = 4,
        OPERATION_TYPE_TOTALS = 5,
        OPERATION_TYPE_LOG_UPLOAD = 6,
        OPERATION_TYPE_NOTIFICATION_ERROR = 7,
        OPERATION_TYPE_OFFLINE_OPERATIONS = 8,
        OPERATION_TYPE_CHIP_DATA = 9,
        /// <summary>
        /// NONE sits at 10 in the middle of the range, and later operations continue at 11.
        /// </summary>
        OPERATION_TYPE_NONE = 10,
        OPERATION_TYPE_REFUND = 11,
        OPERATION_TYPE_PRE_AUTHORIZATION = 12,
        OPERATION_TYPE_DATA_ACQUISITION = 13,
        OPERATION_TYPE_CARDINTERACTION = 14,
        OPERATION_TYPE_WIFI_CONNECTION = 15,
        OPERATION_TYPE_REBOOT = 16
    }

    public enum PosSoftwareUpdateResultCode
    {
        POS_SOFTWARE_UPDATE_RESULT_PERFORMED = 1,
        POS_SOFTWARE_UPDATE_RESULT_FAILED = 2
    }

    public enum PosStatusCode
    {
        POS_STATUS_OPERATIVE = 1,
        POS_STATUS_DISCONNECTED = 2,
        POS_STATUS_TO_CONFIGURE = 3,
        POS_STATUS_TO_RECOVER = 4,
        POS_STATUS_TAMPERED = 5,
        POS_STATUS_OPERATION_IN_PROGRESS = 6,
        POS_STATUS_UNAUTHORIZED = 7,
    }

    public enum TechnologyTypeCode
    {
        TECHNOLOGY_TYPE_MAGNETIC_STRIPE = 1,
        TECHNOLOGY_TYPE_CONTACT_CHIP = 2,
        TECHNOLOGY_TYPE_CONTACTLESS_CHIP = 3,
        TECHNOLOGY_TYPE_NONE = 4
    }
    
    /// <summary>
    /// Values start at 1. RESULT_POS_BUSY is 8 here, while CardInteractionResultCode gives the same
    /// name 4, so results cannot be converted between the two by number.
    /// </summary>
    public enum TransactionResultCode
    {
        RESULT_TRANSACTION_PERFORMED = 1,
        RESULT_TRANSACTION_DENIED = 2,
        RESULT_POS_COMMUNICATION_ERROR = 3,
        RESULT_BANK_HOST_COMMUNICATION_ERROR = 4,
        RESULT_ABORTED_BY_USER = 5,
        RESULT_INACTIVITY_TIMEOUT = 6,
        RESULT_POS_ERROR = 7,
        RESULT_POS_BUSY = 8,
        RESULT_TRANSACTION_NONE = 9
    }
}
