/*
 * Gives the host's fixed set of reply outcomes, each with a numeric code, a text and a key. The
 * constructor is private, so these four static instances are the only values. The tests read the
 * codes -1, 1 and 2 from a reply's listErrors.
 */
namespace SyveTo.Browser.Extension.common
{
    class clsOutputError
    {
        /// <summary>
        /// SUCCESS is 0 and GENERIC_ERROR is -1; the codes 1 and 2 name the two input faults.
        /// </summary>
        public static readonly clsOutputError SUCCESS = new clsOutputError(0, "Success", "SyveTo.Browser.Extension.Output.Success");
        public static readonly clsOutputError GENERIC_ERROR = new clsOutputError(-1, "Generic error", "SyveTo.Browser.Extension.Output.Error.Generic");
        public static readonly clsOutputError INVALID_COMMAND = new clsOutputError(1, "Invalid command", "SyveTo.Browser.Extension.Output.Error.InvalidCommand");
        public static readonly clsOutputError PARAMETERS_ERROR = new clsOutputError(2, "Parameters error", "SyveTo.Browser.Extension.Output.Error.Parameters");

        public long Code { get; private set; }

        public string Description { get; private set; }

        public string ErrorKey { get; private set; }

        private clsOutputError(long code, string description, string errorKey)
        {
            this.Code = code;
            this.Description = description;
            this.ErrorKey = errorKey;
        }
    }
}
