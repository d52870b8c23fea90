/*
 * Holds the AAG status types. BatchLodgeQueryResult turns the status string of a query reply into
 * AagPayloadStatus and copies its message into ErrorMessage. The other settable members are left
 * for the caller to fill.
 */
namespace SbrConnectUtilsLib
{
    public static class AagEnums
    {
        public enum AagPayloadStatus
        {
            AwaitingResponse,
            Success,
            Failed,
            ErrorResponse
        }
    }

    // The AAG answer to a batch-lodge query: the lodgement's state (Pending, Success or Failed) and its message.
    public class BatchLodgeQueryResponse
    {
        public string RequestId { get; set; }
        public string Status { get; set; }
        public string Message { get; set; }
    }

    public class BatchLodgeQueryResult
    {
        public BatchLodgeQueryResult(BatchLodgeQueryResponse batchLodgeQueryResponse)
        {
            BatchLodgeQueryResponse = batchLodgeQueryResponse;
            // The match is exact and case-sensitive. "success" in lower case, any other string, or
            // a null reply all become ErrorResponse.
            Status = batchLodgeQueryResponse?.Status switch
            {
                "Success" => AagEnums.AagPayloadStatus.Success,
                "Pending" => AagEnums.AagPayloadStatus.AwaitingResponse,
                "Failed" => AagEnums.AagPayloadStatus.Failed,
                _ => AagEnums.AagPayloadStatus.ErrorResponse
            };
            // The message is copied whatever the status, so a successful query also fills
            // ErrorMessage. A null reply gives "No result returned".
            ErrorMessage = batchLodgeQueryResponse?.Message ?? "No result returned";
        }

        public BatchLodgeQueryResponse BatchLodgeQueryResponse { get; }
        public AagEnums.AagPayloadStatus Status { get; set; }
        public string ErrorMessage { get; set; }
        public string ResponsePayload { get; set; }
        public bool SuccessfulInteraction { get; set; }
    }
}
