using System;
using ZWaveJS.NET;

namespace HSPI_ZWavePlus.ZWave {
	/// <summary>
	/// Wraps a driver command result so that timeouts and other local failures can be reported in
	/// the same shape.
	/// </summary>
	internal class ZWaveJsCmdResult {

		/// <summary>
        /// Did call success?
        /// </summary>
        public bool Success { get; internal set; }

        /// <summary>
        /// Result Message (or null if setting has no influence)
        /// </summary>
        public string Message { get; internal set; }

        /// <summary>
        /// The error code (or null if no error happened)
        /// </summary>
        public string ErrorCode { get; internal set; }

        /// <summary>
        /// The payload
        /// </summary>
        public object ResultPayload { get; private set; }

        /// <summary>
        /// The runtime type of the payload
        /// </summary>
        /// <returns></returns>
        public Type PayloadType { get; private set; }

        public ZWaveJsCmdResult(CMDResult result) {
	        Success = result.Success;
	        Message = result.Message;
	        ErrorCode = result.ErrorCode;
	        ResultPayload = result.ResultPayload;
	        PayloadType = result.PayloadType;
        }

        /// <summary>
        /// Leaves ResultPayload and PayloadType null, so callers must check Success before reading
        /// the payload.
        /// </summary>
        public ZWaveJsCmdResult(string errorCode, string message, bool success) {
	        Success = success;
	        ErrorCode = errorCode;
	        Message = message;
        }

        /// <summary>
        /// Appends the error code in parentheses when present, for example "Timeout occured...
        /// (HS.ZWP.ERR.001)".
        /// </summary>
        public string FormatErrorMsg() {

	        string msg = Message;
	        
	        if (!string.IsNullOrEmpty(ErrorCode)) {
		        msg += $" ({ErrorCode})";
	        }

	        return msg;
        }

	}
}
