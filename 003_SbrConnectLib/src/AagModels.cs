using SbrConnectUtilsLib;

namespace SbrConnectLib
{
    // The outcome of an AAG batch lodge; the receipt is the request id of a successful lodge.
    public class BatchLodgeResult
    {
        public object BatchLodgeResponse { get; set; }
        public string ErrorMessage { get; set; }
        public string ResponsePayload { get; set; }
        public bool SuccessfulInteraction { get; set; }
        public AagEnums.AagPayloadStatus Status { get; set; }
        public string ReceiptId => (BatchLodgeResponse as BatchLodgeResponseSuccess)?.RequestId;
    }

    // {"result": "Success", "requestId": "..."}
    public class BatchLodgeResponseSuccess
    {
        public string Result { get; set; }
        public string RequestId { get; set; }
    }

    // {"code": 3, "message": "..."}
    public class BatchLodgeResponseError
    {
        public int Code { get; set; }
        public string Message { get; set; }
    }

    // {"message": "Unauthorized"}
    public class BatchLodgeResponseUnauthorised
    {
        public string Message { get; set; }
    }

    // packetType 6 asks for a first-time token, 7 for a refreshed one; tertiaryData holds the ids.
    public class AagAuthTokenRequest
    {
        public int packetType { get; set; }
        public string tertiaryData { get; set; }
    }

    // State 0: UserIdentifier is the token; otherwise Message tells why not.
    public class AagAuthTokenResponse
    {
        public int State { get; set; }
        public string UserIdentifier { get; set; }
        public string Message { get; set; }
    }
}
