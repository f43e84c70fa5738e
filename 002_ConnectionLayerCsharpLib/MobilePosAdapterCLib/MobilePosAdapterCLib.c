/*
 * MobilePosAdapterCLib: the native client of the MPosServer gateway, for JalreraCLibInterop.
 *
 * Each function sends the gateway request struct of its command type over TCP and returns the
 * gateway's reply. The structs below are the wire contract: they mirror, field for field, the
 * request and response structs of the 005 Command classes (MPosServer.Gateway), whose sequential
 * .NET marshalling uses the same natural alignment as this compiler. Text fields are fixed-size,
 * NUL-terminated char arrays; bool fields are 4-byte ints.
 *
 * The gateway address is read from the environment on every connection:
 *   MPOS_GATEWAY_HOST (default 127.0.0.1) and MPOS_GATEWAY_PORT (default 10000).
 * Each request opens its own connection, goes out in one write (the gateway takes one TCP read
 * as one command), has its whole reply read, and closes it: the gateway serves one client at a
 * time and accepts the next only after a drop, so a connection kept open would lock out its other
 * clients.
 *
 * Functions returning a pointer return a reply buffer of the calling thread, valid until that
 * thread's next call of such a function, or NULL when the gateway could not be reached or holds
 * no result of the kind asked for.
 */

#include <errno.h>
#include <netdb.h>
#include <netinet/in.h>
#include <netinet/tcp.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <sys/socket.h>
#include <sys/time.h>
#include <unistd.h>

#define EXPORT __attribute__((visibility("default")))

#define GATEWAY_DEFAULT_HOST "127.0.0.1"
#define GATEWAY_DEFAULT_PORT "10000"
/* Every gateway command replies at once; a silent gateway is given up after this. */
#define GATEWAY_TIMEOUT_SECONDS 30

/* Command codes, as in 005 CommandType.cs. */
enum CommandType
{
    MOBILEPOSADAPERCOMMANDTYPE_STARTUP = 10,
    MOBILEPOSADAPERCOMMANDTYPE_SHUTDOWN = 11,
    MOBILEPOSADAPERCOMMANDTYPE_CONNECT = 12,
    MOBILEPOSADAPERCOMMANDTYPE_DISCONNECT = 13,
    MOBILEPOSADAPERCOMMANDTYPE_PAYMENT = 14,
    MOBILEPOSADAPERCOMMANDTYPE_REVERSEPAYMENT = 16,
    MOBILEPOSADAPERCOMMANDTYPE_DLL = 17,
    MOBILEPOSADAPERCOMMANDTYPE_CLOSESESSION = 18,
    MOBILEPOSADAPERCOMMANDTYPE_SHOWPOSMENU = 22,
    MOBILEPOSADAPERCOMMANDTYPE_REBOOT = 23,
    MOBILEPOSADAPERCOMMANDTYPE_REVERSEREACTIVEPAYMENT = 24,
    MOBILEPOSADAPERCOMMANDTYPE_ISSTARTEDUP = 100,
    MOBILEPOSADAPERCOMMANDTYPE_GETEVENT = 101,
    MOBILEPOSADAPERCOMMANDTYPE_GETCURRENTPOS = 102,
    MOBILEPOSADAPERCOMMANDTYPE_GETSOFTWAREVERSION = 103,
    MOBILEPOSADAPERCOMMANDTYPE_GETPOSSOFTWAREVERSION = 104,
    MOBILEPOSADAPERCOMMANDTYPE_GETPOSINFO = 105,
    MOBILEPOSADAPERCOMMANDTYPE_GETPOSSTATUS = 106,
    MOBILEPOSADAPERCOMMANDTYPE_GETPOSID = 107,
    MOBILEPOSADAPERCOMMANDTYPE_GETTERMINALID = 108,
    MOBILEPOSADAPERCOMMANDTYPE_GETLASTTRANSACTIONRESULT = 109,
    MOBILEPOSADAPERCOMMANDTYPE_GETTRANSACTIONRESULT = 112,
    MOBILEPOSADAPERCOMMANDTYPE_CANCELTRANSACTION = 116,
    MOBILEPOSADAPERCOMMANDTYPE_REFUND = 117,
    MOBILEPOSADAPERCOMMANDTYPE_PRE_AUTHORIZATION = 118,
    MOBILEPOSADAPERCOMMANDTYPE_TOTALS_SESSION = 119,
    MOBILEPOSADAPERCOMMANDTYPE_DATA_ACQUISITION = 120,
    MOBILEPOSADAPERCOMMANDTYPE_DATA_ACQUISITION_RESULT = 121,
    MOBILEPOSADAPERCOMMANDTYPE_CARD_INTERACTION = 122,
    MOBILEPOSADAPERCOMMANDTYPE_CARD_INTERACTION_RESULT = 123,
    MOBILEPOSADAPERCOMMANDTYPE_SETUSERID = 127
};

/* Operation types of a transaction result, as in 004 OperationType (MposTags.cs). */
enum OperationType
{
    OPERATION_TYPE_DLL = 1,
    OPERATION_TYPE_PAYMENT = 2,
    OPERATION_TYPE_CLOSESESSION = 3,
    OPERATION_TYPE_REVERSAL = 4,
    OPERATION_TYPE_TOTALS = 5,
    OPERATION_TYPE_REFUND = 11,
    OPERATION_TYPE_PRE_AUTHORIZATION = 12
};

/* optype of a pre-authorization request (118). */
enum PreAuthorizationType
{
    PRE_AUTHORIZATION_OPTYPE_PRE_AUTHORIZATION = 1,
    PRE_AUTHORIZATION_OPTYPE_INTEGRATIVE = 2,
    PRE_AUTHORIZATION_OPTYPE_CLOSING = 3
};

/* optype of a totals request (119). */
enum TotalsType
{
    TOTALS_OPTYPE_LOCAL = 1,
    TOTALS_OPTYPE_DAILY = 2,
    TOTALS_OPTYPE_HOST = 3
};

/* ---------------------------------------------------------------- requests */

typedef struct
{
    int32_t type;
} CommandStruct;

typedef struct
{
    int32_t type;
    int32_t deviceType;
} ConnectCommandStruct;

typedef struct
{
    int32_t type;
    int32_t amount;
    int32_t cahbackAmount;
    char transactionId[64];
    int32_t onlineFlag;
    char payTechFilter[5];
    char terminalId[9];
    char addDataField47[256];
    char addDataField48[256];
} PaymentCommandStruct;

typedef struct
{
    int32_t type;
    char terminalId[9];
    char paymentIdTrx[64];
    char transactionId[64];
    char addDataField47[256];
    char addDataField48[256];
} ReversePaymentCommandStruct;

/* 002 Model.RetroactiveReversalData */
typedef struct
{
    char cardPAN[6];
    char AIIC[12];
    char amount[9];
    char autCode[7];
    char STAN[7];
    char date[7];
    char time[5];
    char preAuthCode[13];
} RetroactiveReversalData;

typedef struct
{
    int32_t type;
    char terminalId[9];
    char paymentIdTrx[64];
    char transactionId[64];
    char addDataField47[256];
    char addDataField48[256];
    RetroactiveReversalData data;
} ReverseReactivePaymentCommandStruct;

/* 002 Model.BankHost */
typedef struct
{
    int32_t hostConnectionType;
    char ipAddress[16];
    int32_t tcpPort;
    int32_t hostTransportProtocol;
    char gtId[6];
    char gprsAPN[65];
    char gprsUserName[16];
    char gprsPassword[9];
    int32_t tlsCertificateId;
    char personalizationId[11];
    int32_t gtIndex;
    int32_t ignoreConnectionParameters;
} BankHost;

typedef struct
{
    int32_t type;
    char terminalId[9];
    BankHost bankHost;
    char idtrx[64];
    char tidFlags[5];
} DllCommandStruct;

typedef struct
{
    int32_t type;
    char terminalId[9];
} CloseSessionCommandStruct;

typedef struct
{
    int32_t type;
    uint8_t rebootMask[5];
} RebootCommandStruct;

typedef struct
{
    int32_t type;
    char terminalId[9];
    int32_t amount;
    char transactionId[64];
} RefundCommandStruct;

typedef struct
{
    int32_t type;
    char terminalId[9];
    int32_t amount;
    int32_t optype;
    char preAuthorizationCode[11];
    char transactionId[64];
    char addDataField47[256];
    char addDataField48[256];
} PreAutorizationCommandStruct;

typedef struct
{
    int32_t type;
    char terminalId[9];
    int32_t optype;
} TotalsSessionCommandStruct;

/* 002 Model.DataAcquisitionRequest */
typedef struct
{
    int32_t actionValue;
    int32_t timeout;
    int32_t customerCancel;
    int32_t showOnDisplay;
} DataAcquisitionRequest;

typedef struct
{
    int32_t type;
    DataAcquisitionRequest request;
} DataAcquisitionCommandStruct;

/* 002 Model.CardInteractionRequest */
typedef struct
{
    char cardInteractionCommand[5];
    char apduCommand[2049];
    int32_t huntingTime;
    int32_t magOptions;
    int32_t iccOption;
    int32_t ctlsOption;
    int32_t samSlot;
    int32_t powerOff;
    int32_t lastcmd;
} CardInteractionRequest;

typedef struct
{
    int32_t type;
    CardInteractionRequest request;
} CardInteractionCommandStruct;

/* Also the reply of SETUSERID. */
typedef struct
{
    int32_t type;
    char userId[32];
} SetUserIdStruct;

/* ---------------------------------------------------------------- replies */

/* The reply of every action and of the int queries. */
typedef struct
{
    int32_t type;
    int32_t result;
} IntResponse;

typedef struct
{
    int32_t type;
    char posId[33];
} GetPosIdResponse;

typedef struct
{
    int32_t type;
    char terminalId[9];
} GetTerminalIdResponse;

typedef struct
{
    int32_t type;
    char softwareVersion[65];
} GetSoftwareVersionResponse;

typedef struct
{
    char tid[9];
    int32_t posStatusCode;
    int32_t originalIndex;
    int64_t tidAbilitations;
    char currency[4];
    char countrycode[4];
} TidInfo;

#define POS_MAX_TIDS_NUMBER 5

typedef struct
{
    int32_t type;
    char softwareRelease[33];
    char productCode[33];
    char productRelease[33];
    char matricola[33];
    int32_t numTids;
    TidInfo tids[POS_MAX_TIDS_NUMBER];
} GetPosInfoResponse;

/* 002 Model.PosInfo: the reply without its header. */
typedef struct
{
    char softwareRelease[33];
    char productCode[33];
    char productRelease[33];
    char matricola[33];
    int32_t numTids;
    TidInfo tids[POS_MAX_TIDS_NUMBER];
} PosInfo;

#define RECEIPT_MAX_ROWS_NUMBER 200

typedef struct
{
    char text[49];
    int32_t attribute;
} ReceiptRowStruct;

typedef struct
{
    int32_t numReceiptRows;
    int32_t signatureRequired;
    ReceiptRowStruct rows[RECEIPT_MAX_ROWS_NUMBER];
} ReceiptStruct;

/* Reply of GETLASTTRANSACTIONRESULT, and head of every GETTRANSACTIONRESULT reply. */
typedef struct
{
    int32_t type;
    int32_t operationType;
    char posId[33];
    char terminalId[9];
    char transactionId[64];
    int32_t transactionResult;
    char transactionDate[9];
    char transactionTime[10];
    char stan[7];
    int32_t isReceiptPresent;
    ReceiptStruct receipt;
} TransactionResultStruct;

/* 25 fields of 65 characters, in field-id order. */
typedef struct
{
    char fields[25][65];
} ReceiptExtendedDataStruct;

typedef struct
{
    TransactionResultStruct transactionResultBase;
    int32_t amount;
    int32_t cashbackAmount;
    char pan[20];
    int32_t cardType;
    int32_t technologyType;
    char acquirerId[12];
    char acquirerName[17];
    char approvalCode[7];
    char merchantId[16];
    char actionCode[4];
    char posMessage[17];
    char emvApplicationId[33];
    ReceiptExtendedDataStruct receiptExtendedData;
} PaymentResultStruct;

typedef struct
{
    TransactionResultStruct transactionResultBase;
    int32_t amount;
    char pan[20];
    int32_t cardType;
    int32_t technologyType;
    char acquirerId[12];
    char acquirerName[17];
    char approvalCode[7];
    char merchantId[16];
    char actionCode[4];
    ReceiptExtendedDataStruct receiptExtendedData;
} ReversalResultStruct;

typedef struct
{
    TransactionResultStruct transactionResultBase;
    int32_t amount;
    char pan[20];
    int32_t cardType;
    int32_t technologyType;
    char acquirerId[12];
    char acquirerName[17];
    char approvalCode[7];
    char merchantId[16];
    char actionCode[4];
    char posMessage[17];
    char emvApplicationId[33];
    ReceiptExtendedDataStruct receiptExtendedData;
} RefundResultStruct;

typedef struct
{
    TransactionResultStruct transactionResultBase;
    int32_t amount;
    char pan[20];
    int32_t cardType;
    int32_t technologyType;
    int32_t optype;
    char acquirerId[12];
    char acquirerName[17];
    char approvalCode[7];
    char merchantId[16];
    char actionCode[4];
    char posMessage[17];
    char emvApplicationId[33];
    char preAuthorizationCode[11];
    ReceiptExtendedDataStruct receiptExtendedData;
} PreAuthResultStruct;

typedef struct
{
    TransactionResultStruct transactionResultBase;
    int32_t result;
    char remoteTotals[17];
    char localTotals[17];
} CloseSessionResultStruct;

typedef struct
{
    TransactionResultStruct transactionResultBase;
    char acquirerList[999];
} DllResultStruct;

typedef struct
{
    char acquirerName[17];
    int32_t DCCOperationType;
    int32_t PaymentTotals;
    int32_t PaymentNumber;
    int32_t ReversalTotals;
    int32_t ReversalNumber;
    int32_t CashBackCreditPaymentNumber;
    int32_t TipCreditPaymentsTotals;
    int32_t TipCreditPaymentNumber;
    int32_t CreditRefundsTotals;
    int32_t CreditRefundsNumber;
    int32_t ToNotifyPaymentsTotals;
    int32_t ToNotifyPaymentNumber;
    int32_t AcquirerTotals;
} AcquirerStructLocal;

typedef struct
{
    TransactionResultStruct transactionResultBase;
    int32_t TotalResultType;
    int32_t NumberOfAcquirer;
    int32_t GlobalTotal;
    AcquirerStructLocal Acquirer[20];
} TotalResultStruct;

/* No ResponseStruct header. */
typedef struct
{
    int32_t result;
    int32_t actionValue;
    int32_t dataFormat;
    char data[2049];
} GetDataAcquisitionResultCommandResponse;

/* No ResponseStruct header. */
typedef struct
{
    char cardInteractionCommand[5];
    int32_t resultCode;
    int32_t cardPresent;
    int32_t track1Lenght;
    char track1Data[2049];
    int32_t track2Lenght;
    char track2Data[2049];
    int32_t track3Lenght;
    char track3Data[2049];
    char iccCardType[3];
    char clessCardType[3];
    int32_t atrLength;
    char atr[2049];
    char response[2049];
    char cancelledCommand[3];
} GetCardInterctionResultCommandResponse;

typedef union
{
    TransactionResultStruct transaction;
    PaymentResultStruct payment;
    ReversalResultStruct reversal;
    RefundResultStruct refund;
    PreAuthResultStruct preAuth;
    CloseSessionResultStruct closeSession;
    DllResultStruct dll;
    TotalResultStruct total;
    GetDataAcquisitionResultCommandResponse dataAcquisition;
    GetCardInterctionResultCommandResponse cardInteraction;
} ReplyBuffer;

static __thread ReplyBuffer replyBuffer;

/* ---------------------------------------------------------------- gateway link */

static const char *setting(const char *name, const char *defaultValue)
{
    const char *value = getenv(name);
    return (value != NULL && value[0] != '\0') ? value : defaultValue;
}

static int gatewayConnect(void)
{
    struct addrinfo hints;
    struct addrinfo *addresses;
    struct addrinfo *address;
    struct timeval timeout = { GATEWAY_TIMEOUT_SECONDS, 0 };
    int one = 1;
    int fd = -1;

    memset(&hints, 0, sizeof hints);
    hints.ai_family = AF_UNSPEC;
    hints.ai_socktype = SOCK_STREAM;
    if (getaddrinfo(setting("MPOS_GATEWAY_HOST", GATEWAY_DEFAULT_HOST),
                    setting("MPOS_GATEWAY_PORT", GATEWAY_DEFAULT_PORT), &hints, &addresses) != 0)
    {
        return -1;
    }
    for (address = addresses; address != NULL; address = address->ai_next)
    {
        fd = socket(address->ai_family, address->ai_socktype, address->ai_protocol);
        if (fd < 0)
        {
            continue;
        }
        if (connect(fd, address->ai_addr, address->ai_addrlen) == 0)
        {
            break;
        }
        close(fd);
        fd = -1;
    }
    freeaddrinfo(addresses);
    if (fd >= 0)
    {
        setsockopt(fd, SOL_SOCKET, SO_RCVTIMEO, &timeout, sizeof timeout);
        setsockopt(fd, SOL_SOCKET, SO_SNDTIMEO, &timeout, sizeof timeout);
        setsockopt(fd, IPPROTO_TCP, TCP_NODELAY, &one, sizeof one);
    }
    return fd;
}

static int sendAll(int fd, const void *data, size_t size)
{
    const char *next = data;
    while (size > 0)
    {
        ssize_t sent = send(fd, next, size, MSG_NOSIGNAL);
        if (sent < 0 && errno == EINTR)
        {
            continue;
        }
        if (sent <= 0)
        {
            return -1;
        }
        next += sent;
        size -= (size_t)sent;
    }
    return 0;
}

static int receiveAll(int fd, void *data, size_t size)
{
    char *next = data;
    while (size > 0)
    {
        ssize_t received = recv(fd, next, size, 0);
        if (received < 0 && errno == EINTR)
        {
            continue;
        }
        if (received <= 0)
        {
            return -1;
        }
        next += received;
        size -= (size_t)received;
    }
    return 0;
}

/* Size of a GETTRANSACTIONRESULT reply: the gateway answers with the struct of the handler that
 * accepts the result's operation type, and with the plain transaction result otherwise. */
static size_t transactionResultSize(int32_t operationType)
{
    switch (operationType)
    {
    case OPERATION_TYPE_DLL:
        return sizeof(DllResultStruct);
    case OPERATION_TYPE_PAYMENT:
        return sizeof(PaymentResultStruct);
    case OPERATION_TYPE_CLOSESESSION:
        return sizeof(CloseSessionResultStruct);
    case OPERATION_TYPE_REVERSAL:
        return sizeof(ReversalResultStruct);
    case OPERATION_TYPE_TOTALS:
        return sizeof(TotalResultStruct);
    case OPERATION_TYPE_REFUND:
        return sizeof(RefundResultStruct);
    case OPERATION_TYPE_PRE_AUTHORIZATION:
        return sizeof(PreAuthResultStruct);
    default:
        return sizeof(TransactionResultStruct);
    }
}

/*
 * Sends one request and reads its whole reply into reply, zero-filled first. replySize is the
 * reply's size; for GETTRANSACTIONRESULT it is the room available and the size is taken from
 * the operation type at offset 4. Returns 0, or -1 when the gateway could not be reached or
 * broke off.
 */
static int gatewayRequest(const void *request, size_t requestSize, void *reply, size_t replySize)
{
    int result = -1;
    size_t head = 2 * sizeof(int32_t);
    int fd;

    memset(reply, 0, replySize);
    fd = gatewayConnect();
    if (fd < 0)
    {
        return result;
    }
    if (sendAll(fd, request, requestSize) == 0)
    {
        if (((const CommandStruct *)request)->type == MOBILEPOSADAPERCOMMANDTYPE_GETTRANSACTIONRESULT)
        {
            if (receiveAll(fd, reply, head) == 0)
            {
                size_t size = transactionResultSize(((const TransactionResultStruct *)reply)->operationType);
                result = receiveAll(fd, (char *)reply + head, (size < replySize ? size : replySize) - head);
            }
        }
        else
        {
            result = receiveAll(fd, reply, replySize);
        }
    }
    close(fd);
    return result;
}

/* Copies text into a fixed field, cut to fit; NULL gives an empty field. */
static void copyText(char *field, size_t fieldSize, const char *text)
{
    size_t length = 0;
    if (text != NULL)
    {
        length = strnlen(text, fieldSize - 1);
        memcpy(field, text, length);
    }
    field[length] = '\0';
}

#define COPY_TEXT(field, text) copyText((field), sizeof(field), (text))

/* For the commands that carry only a header and answer with an int. */
static int32_t requestInt(int32_t type)
{
    CommandStruct request = { type };
    IntResponse response;
    if (gatewayRequest(&request, sizeof request, &response, sizeof response) != 0)
    {
        return 0;
    }
    return response.result;
}

/* For the commands that carry only a header and answer with a struct of the given size. */
static void *requestReply(int32_t type, size_t replySize)
{
    CommandStruct request = { type };
    if (gatewayRequest(&request, sizeof request, &replyBuffer, replySize) != 0)
    {
        return NULL;
    }
    return &replyBuffer;
}

static void *transactionResult(int32_t operationType)
{
    if (requestReply(MOBILEPOSADAPERCOMMANDTYPE_GETTRANSACTIONRESULT, sizeof replyBuffer) == NULL
        || replyBuffer.transaction.operationType != operationType)
    {
        return NULL;
    }
    return &replyBuffer;
}

static void payment(const char *terminalId, int amount, int cashbackAmount, const char *idtrx, int onlineFlag,
                    const char *payTechFilter, const char *addDataField47, const char *addDataField48)
{
    PaymentCommandStruct request;
    IntResponse response;
    memset(&request, 0, sizeof request);
    request.type = MOBILEPOSADAPERCOMMANDTYPE_PAYMENT;
    request.amount = amount;
    request.cahbackAmount = cashbackAmount;
    COPY_TEXT(request.transactionId, idtrx);
    request.onlineFlag = onlineFlag;
    COPY_TEXT(request.payTechFilter, payTechFilter);
    COPY_TEXT(request.terminalId, terminalId);
    COPY_TEXT(request.addDataField47, addDataField47);
    COPY_TEXT(request.addDataField48, addDataField48);
    gatewayRequest(&request, sizeof request, &response, sizeof response);
}

static void reversePayment(const char *terminalId, const char *paymentIdTrx, const char *idtrx,
                           const char *field47, const char *field48)
{
    ReversePaymentCommandStruct request;
    IntResponse response;
    memset(&request, 0, sizeof request);
    request.type = MOBILEPOSADAPERCOMMANDTYPE_REVERSEPAYMENT;
    COPY_TEXT(request.terminalId, terminalId);
    COPY_TEXT(request.paymentIdTrx, paymentIdTrx);
    COPY_TEXT(request.transactionId, idtrx);
    COPY_TEXT(request.addDataField47, field47);
    COPY_TEXT(request.addDataField48, field48);
    gatewayRequest(&request, sizeof request, &response, sizeof response);
}

static void preAuthorization(const char *terminalId, int amount, const char *idtrx, int optype,
                             const char *preAuthorizationCode, const char *addDataField47, const char *addDataField48)
{
    PreAutorizationCommandStruct request;
    IntResponse response;
    memset(&request, 0, sizeof request);
    request.type = MOBILEPOSADAPERCOMMANDTYPE_PRE_AUTHORIZATION;
    COPY_TEXT(request.terminalId, terminalId);
    request.amount = amount;
    request.optype = optype;
    COPY_TEXT(request.preAuthorizationCode, preAuthorizationCode);
    COPY_TEXT(request.transactionId, idtrx);
    COPY_TEXT(request.addDataField47, addDataField47);
    COPY_TEXT(request.addDataField48, addDataField48);
    gatewayRequest(&request, sizeof request, &response, sizeof response);
}

static void totalsSession(const char *terminalId, int optype)
{
    TotalsSessionCommandStruct request;
    IntResponse response;
    memset(&request, 0, sizeof request);
    request.type = MOBILEPOSADAPERCOMMANDTYPE_TOTALS_SESSION;
    COPY_TEXT(request.terminalId, terminalId);
    request.optype = optype;
    gatewayRequest(&request, sizeof request, &response, sizeof response);
}

/* ---------------------------------------------------------------- exported functions */

EXPORT void MobilePosAdapter_startup(void)
{
    requestInt(MOBILEPOSADAPERCOMMANDTYPE_STARTUP);
}

EXPORT void MobilePosAdapter_shutdown(void)
{
    requestInt(MOBILEPOSADAPERCOMMANDTYPE_SHUTDOWN);
}

EXPORT int MobilePosAdapter_isStartedUp(void)
{
    return requestInt(MOBILEPOSADAPERCOMMANDTYPE_ISSTARTEDUP);
}

/* The interop declares no reboot mask: an empty one is sent. */
EXPORT void MobilePosAdapter_reboot(void)
{
    RebootCommandStruct request;
    IntResponse response;
    memset(&request, 0, sizeof request);
    request.type = MOBILEPOSADAPERCOMMANDTYPE_REBOOT;
    gatewayRequest(&request, sizeof request, &response, sizeof response);
}

EXPORT void MobilePosAdapter_setUserID(const char *userId)
{
    SetUserIdStruct request;
    SetUserIdStruct response;
    memset(&request, 0, sizeof request);
    request.type = MOBILEPOSADAPERCOMMANDTYPE_SETUSERID;
    COPY_TEXT(request.userId, userId);
    gatewayRequest(&request, sizeof request, &response, sizeof response);
}

/* 0 is the layer's built-in stub, any other value the terminal the gateway is configured for. */
EXPORT int MobilePosAdapter_connectPos(int deviceIdentifier)
{
    ConnectCommandStruct request = { MOBILEPOSADAPERCOMMANDTYPE_CONNECT, deviceIdentifier };
    IntResponse response;
    if (gatewayRequest(&request, sizeof request, &response, sizeof response) != 0)
    {
        return 0;
    }
    return response.result;
}

EXPORT void MobilePosAdapter_disconnectPos(void)
{
    requestInt(MOBILEPOSADAPERCOMMANDTYPE_DISCONNECT);
}

EXPORT int MobilePosAdapter_getEvent(void)
{
    return requestInt(MOBILEPOSADAPERCOMMANDTYPE_GETEVENT);
}

EXPORT int MobilePosAdapter_getCurrentPos(void)
{
    return requestInt(MOBILEPOSADAPERCOMMANDTYPE_GETCURRENTPOS);
}

EXPORT int MobilePosAdapter_getPosStatus(void)
{
    return requestInt(MOBILEPOSADAPERCOMMANDTYPE_GETPOSSTATUS);
}

/* The text getters fill the caller's buffer, which must hold at least 65 bytes. */
EXPORT void MobilePosAdapter_getSoftwareVersion(char *softwareVersion)
{
    CommandStruct request = { MOBILEPOSADAPERCOMMANDTYPE_GETSOFTWAREVERSION };
    GetSoftwareVersionResponse response;
    gatewayRequest(&request, sizeof request, &response, sizeof response);
    copyText(softwareVersion, sizeof response.softwareVersion, response.softwareVersion);
}

EXPORT void MobilePosAdapter_getPosSoftwareVersion(char *posSoftwareVersion)
{
    CommandStruct request = { MOBILEPOSADAPERCOMMANDTYPE_GETPOSSOFTWAREVERSION };
    GetSoftwareVersionResponse response;
    gatewayRequest(&request, sizeof request, &response, sizeof response);
    copyText(posSoftwareVersion, sizeof response.softwareVersion, response.softwareVersion);
}

EXPORT void MobilePosAdapter_getPosId(char *posId)
{
    CommandStruct request = { MOBILEPOSADAPERCOMMANDTYPE_GETPOSID };
    GetPosIdResponse response;
    gatewayRequest(&request, sizeof request, &response, sizeof response);
    copyText(posId, sizeof response.posId, response.posId);
}

EXPORT void MobilePosAdapter_getTerminalId(char *terminalId)
{
    CommandStruct request = { MOBILEPOSADAPERCOMMANDTYPE_GETTERMINALID };
    GetTerminalIdResponse response;
    gatewayRequest(&request, sizeof request, &response, sizeof response);
    copyText(terminalId, sizeof response.terminalId, response.terminalId);
}

EXPORT void MobilePosAdapter_getPosInfo(PosInfo *posInfo)
{
    CommandStruct request = { MOBILEPOSADAPERCOMMANDTYPE_GETPOSINFO };
    GetPosInfoResponse response;
    gatewayRequest(&request, sizeof request, &response, sizeof response);
    memcpy(posInfo->softwareRelease, response.softwareRelease, sizeof posInfo->softwareRelease);
    memcpy(posInfo->productCode, response.productCode, sizeof posInfo->productCode);
    memcpy(posInfo->productRelease, response.productRelease, sizeof posInfo->productRelease);
    memcpy(posInfo->matricola, response.matricola, sizeof posInfo->matricola);
    posInfo->numTids = response.numTids;
    memcpy(posInfo->tids, response.tids, sizeof posInfo->tids);
}

EXPORT void MobilePosAdapter_payment(const char *terminalId, int amount, const char *idtrx, int onlineFlag,
                                     const char *addDataField47, const char *addDataField48)
{
    payment(terminalId, amount, 0, idtrx, onlineFlag, "", addDataField47, addDataField48);
}

/* The gateway applies the cashback only with a 4-character pay technology filter. */
EXPORT void MobilePosAdapter_cashback(const char *terminalId, int amount, int cashbackAmount, const char *idtrx,
                                      const char *payTechFilter, const char *addDataField47, const char *addDataField48)
{
    payment(terminalId, amount, cashbackAmount, idtrx, 0, payTechFilter, addDataField47, addDataField48);
}

EXPORT void *MobilePosAdapter_getPaymentResult(void)
{
    return transactionResult(OPERATION_TYPE_PAYMENT);
}

EXPORT void MobilePosAdapter_reversePayment(const char *terminalId, const char *paymentIdTrx, const char *idtrx)
{
    reversePayment(terminalId, paymentIdTrx, idtrx, "", "");
}

EXPORT void MobilePosAdapter_reversePaymentExt(const char *terminalId, const char *paymentIdTrx, const char *idtrx,
                                               const char *field47, const char *field48)
{
    reversePayment(terminalId, paymentIdTrx, idtrx, field47, field48);
}

EXPORT void MobilePosAdapter_reverseReactivePayment(const char *terminalId, const char *paymentIdTrx, const char *idtrx,
                                                    const RetroactiveReversalData *data, const char *field47,
                                                    const char *field48)
{
    ReverseReactivePaymentCommandStruct request;
    IntResponse response;
    memset(&request, 0, sizeof request);
    request.type = MOBILEPOSADAPERCOMMANDTYPE_REVERSEREACTIVEPAYMENT;
    COPY_TEXT(request.terminalId, terminalId);
    COPY_TEXT(request.paymentIdTrx, paymentIdTrx);
    COPY_TEXT(request.transactionId, idtrx);
    COPY_TEXT(request.addDataField47, field47);
    COPY_TEXT(request.addDataField48, field48);
    if (data != NULL)
    {
        request.data = *data;
    }
    gatewayRequest(&request, sizeof request, &response, sizeof response);
}

EXPORT void *MobilePosAdapter_getReversalResult(void)
{
    return transactionResult(OPERATION_TYPE_REVERSAL);
}

EXPORT void MobilePosAdapter_refund(const char *terminalId, int amount, const char *idtrx)
{
    RefundCommandStruct request;
    IntResponse response;
    memset(&request, 0, sizeof request);
    request.type = MOBILEPOSADAPERCOMMANDTYPE_REFUND;
    COPY_TEXT(request.terminalId, terminalId);
    request.amount = amount;
    COPY_TEXT(request.transactionId, idtrx);
    gatewayRequest(&request, sizeof request, &response, sizeof response);
}

EXPORT void *MobilePosAdapter_getRefundResult(void)
{
    return transactionResult(OPERATION_TYPE_REFUND);
}

EXPORT void MobilePosAdapter_preAuthorization(const char *terminalId, int amount, const char *idtrx,
                                              const char *addDataField47, const char *addDataField48)
{
    preAuthorization(terminalId, amount, idtrx, PRE_AUTHORIZATION_OPTYPE_PRE_AUTHORIZATION, "",
                     addDataField47, addDataField48);
}

EXPORT void MobilePosAdapter_integrativeAuthorization(const char *terminalId, int amount, const char *idtrx,
                                                      const char *preAuthorizationCode, const char *addDataField47,
                                                      const char *addDataField48)
{
    preAuthorization(terminalId, amount, idtrx, PRE_AUTHORIZATION_OPTYPE_INTEGRATIVE, preAuthorizationCode,
                     addDataField47, addDataField48);
}

EXPORT void MobilePosAdapter_closePreAuthorization(const char *terminalId, int amount, const char *idtrx,
                                                   const char *preAuthorizationCode, const char *addDataField47,
                                                   const char *addDataField48)
{
    preAuthorization(terminalId, amount, idtrx, PRE_AUTHORIZATION_OPTYPE_CLOSING, preAuthorizationCode,
                     addDataField47, addDataField48);
}

EXPORT void *MobilePosAdapter_getPreAuthorizationResult(void)
{
    return transactionResult(OPERATION_TYPE_PRE_AUTHORIZATION);
}

EXPORT void MobilePosAdapter_localTotals(const char *terminalId)
{
    totalsSession(terminalId, TOTALS_OPTYPE_LOCAL);
}

EXPORT void MobilePosAdapter_dailyTotals(const char *terminalId)
{
    totalsSession(terminalId, TOTALS_OPTYPE_DAILY);
}

EXPORT void MobilePosAdapter_hostTotals(const char *terminalId)
{
    totalsSession(terminalId, TOTALS_OPTYPE_HOST);
}

EXPORT void *MobilePosAdapter_getTotalResult(void)
{
    return transactionResult(OPERATION_TYPE_TOTALS);
}

EXPORT void MobilePosAdapter_dll(const char *terminalId, const BankHost *bankHost, const char *idtrx,
                                 const char *tidFlags)
{
    DllCommandStruct request;
    IntResponse response;
    memset(&request, 0, sizeof request);
    request.type = MOBILEPOSADAPERCOMMANDTYPE_DLL;
    COPY_TEXT(request.terminalId, terminalId);
    if (bankHost != NULL)
    {
        request.bankHost = *bankHost;
    }
    COPY_TEXT(request.idtrx, idtrx);
    COPY_TEXT(request.tidFlags, tidFlags);
    gatewayRequest(&request, sizeof request, &response, sizeof response);
}

EXPORT void *MobilePosAdapter_getDllResult(void)
{
    return transactionResult(OPERATION_TYPE_DLL);
}

EXPORT void MobilePosAdapter_closeSession(const char *terminalId)
{
    CloseSessionCommandStruct request;
    IntResponse response;
    memset(&request, 0, sizeof request);
    request.type = MOBILEPOSADAPERCOMMANDTYPE_CLOSESESSION;
    COPY_TEXT(request.terminalId, terminalId);
    gatewayRequest(&request, sizeof request, &response, sizeof response);
}

EXPORT void MobilePosAdapter_cancelTransaction(void)
{
    requestInt(MOBILEPOSADAPERCOMMANDTYPE_CANCELTRANSACTION);
}

EXPORT void MobilePosAdapter_showPosMenu(void)
{
    requestInt(MOBILEPOSADAPERCOMMANDTYPE_SHOWPOSMENU);
}

EXPORT void *MobilePosAdapter_getLastTransactionResult(void)
{
    return requestReply(MOBILEPOSADAPERCOMMANDTYPE_GETLASTTRANSACTIONRESULT, sizeof replyBuffer.transaction);
}

EXPORT void MobilePosAdapter_dataAcquisition(const DataAcquisitionRequest *dataAcquisitionRequest)
{
    DataAcquisitionCommandStruct request;
    IntResponse response;
    memset(&request, 0, sizeof request);
    request.type = MOBILEPOSADAPERCOMMANDTYPE_DATA_ACQUISITION;
    if (dataAcquisitionRequest != NULL)
    {
        request.request = *dataAcquisitionRequest;
    }
    gatewayRequest(&request, sizeof request, &response, sizeof response);
}

EXPORT void *MobilePosAdapter_getDataAcquisitionResult(void)
{
    return requestReply(MOBILEPOSADAPERCOMMANDTYPE_DATA_ACQUISITION_RESULT, sizeof replyBuffer.dataAcquisition);
}

EXPORT void MobilePosAdapter_cardInteractionRequest(const CardInteractionRequest *cardInteractionRequest)
{
    CardInteractionCommandStruct request;
    IntResponse response;
    memset(&request, 0, sizeof request);
    request.type = MOBILEPOSADAPERCOMMANDTYPE_CARD_INTERACTION;
    if (cardInteractionRequest != NULL)
    {
        request.request = *cardInteractionRequest;
    }
    gatewayRequest(&request, sizeof request, &response, sizeof response);
}

EXPORT void *MobilePosAdapter_getCardInteractionResult(void)
{
    return requestReply(MOBILEPOSADAPERCOMMANDTYPE_CARD_INTERACTION_RESULT, sizeof replyBuffer.cardInteraction);
}
