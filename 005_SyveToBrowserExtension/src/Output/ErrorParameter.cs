/*
 * Error record serialized inside a reply's listErrors. It carries a numeric code, a readable
 * message, a message key and free-text detail.
 */
namespace SyveTo.Browser.Extension.Output
{
    class ErrorParameter
    {
        public long code { get; set; }

        public string message { get; set; }

        public string messageCode { get; set; }

        public string detail { get; set; }

        /// <summary>
        /// getOutputError uses this constructor and then overwrites code, message and messageCode.
        /// Detail keeps "Unknown error" unless an exception supplies a stack trace.
        /// </summary>
        public ErrorParameter()
        {
            this.code = -1;
            this.message = "Unknown error";
            this.messageCode = "SyveTo.Browser.Extension.Output.Error.Unknown";
            this.detail = "Unknown error";
        }

        public ErrorParameter(long code, string message, string messageCode)
        {
            this.code = code;
            this.message = message;
            this.messageCode = messageCode;
            this.detail = "";
        }

        public ErrorParameter(long code, string message, string messageCode, string detail)
        {
            this.code = code;
            this.message = message;
            this.messageCode = messageCode;
            this.detail = detail;
        }

        /// <summary>
        /// Used for log output only; the JSON reply comes from the public properties.
        /// </summary>
        public override string ToString()
        {
            return "ErrorParameter [code =" + code.ToString() + " message =" + message + " messageCode =" + messageCode + " detail =" + detail + "]";
        }

    }
}
