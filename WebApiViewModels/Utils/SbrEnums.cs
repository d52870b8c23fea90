namespace WebApiViewModels.Utils
{
    public static class SbrEnums
    {
        public enum SbrPayEventTypes
        {
            UNKNOWN,
            PAYEVNT0003,
            PAYEVNT0003U,
            PAYEVNT0004,
            PAYEVNT0004U
        }

        // SEND: prepared, to be sent; SENTTOGATEWAY: taken by the gateway; RECEIVED: still pending
        // at the gateway; the others are final.
        public enum SbrHeaderStatus
        {
            SEND = 1,
            SENTTOGATEWAY = 2,
            RECEIVED = 3,
            SUCCESS = 4,
            FAILED = 5,
            ERROR = 6,
            EXPORTED = 7
        }
    }
}
