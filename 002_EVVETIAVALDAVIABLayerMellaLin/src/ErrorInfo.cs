/*
 * Records whether an error happened, along with its message and type. SetOverwrite always replaces
 * all three; SetIfClear sets them only when no error has been flagged yet, so the first error is
 * kept; Append adds text and leaves ErrorType as it is.
 */
using System;

namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    public class ErrorInfo
    {
        private bool m_ErrorDetected;
        private string m_ErrorMsg;

        public enum ErrorTypes
        {
            Unspecified = 0,
            TimeoutException,
            ValdaViaException,
            IOException,
            ArgumentNullException,
            IndexOutOfRangeException,
            NullReferenceException,
            InvalidCastException,
            ArgumentOutOfRangeException,
            ArgumentException,
            FormatException,
            DataException,
            OverflowException,
            CryptographicException,
            FileNotFoundException,
            DirectoryNotFoundException,
            SocketException,
            IncorrectCustomerKey,
            CommandRejectedByBootstrapper,
            IrDAReadTimeout,
            NoIrDADetected,
            IRConnectTimeout,
            ExpectedACKNotReceived,
            CancelledByOperator,
            NullDataEncountered,
            ErrCodeInvalidCmd,
            ErrCodeRFPipeNoNetwork,
            GenericReadTimeout
        };
        public ErrorTypes ErrorType;
        public ErrorInfo()
        {
            m_ErrorDetected = false;
            m_ErrorMsg = string.Empty;
            ErrorType = ErrorTypes.Unspecified;
        }
        /// <summary>
        /// Starts in the error state with the given message and type Unspecified.
        /// </summary>
        public ErrorInfo(string ErrMsg)
        {
            SetOverwrite(ErrMsg);
        }
        public void SetOverwrite(string ErrMsg)
        {
            m_ErrorDetected = true;
            m_ErrorMsg = ErrMsg;
            ErrorType = ErrorInfo.ErrorTypes.Unspecified;
        }
        public void SetOverwrite(string ErrMsg, ErrorTypes et)
        {
            m_ErrorDetected = true;
            m_ErrorMsg = ErrMsg;
            ErrorType = et;
        }

        /// <summary>
        /// The new text is joined after a single space. On a fresh object the message is empty, so
        /// "" + " " + "x" gives " x".
        /// </summary>
        public void Append(string ErrMsg)
        {
            m_ErrorDetected = true;
            m_ErrorMsg = m_ErrorMsg + " " + ErrMsg;
        }
        public void SetIfClear(string ErrMsg)
        {
            SetIfClear(ErrMsg, ErrorInfo.ErrorTypes.Unspecified);
        }
        /// <summary>
        /// After SetIfClear("a") then SetIfClear("b"), the message stays "a".
        /// </summary>
        public void SetIfClear(string ErrMsg, ErrorTypes et)
        {
            if (!m_ErrorDetected)
            {
                m_ErrorDetected = true;
                m_ErrorMsg = ErrMsg;
                ErrorType = et;
            }
        }
        /// <summary>
        /// Setting this to false clears the flag but keeps the old message, so a later SetIfClear
        /// will replace that message.
        /// </summary>
        public bool ErrorDetected
        {
            get { return m_ErrorDetected; }
            set { m_ErrorDetected = value; }
        }
        /// <summary>
        /// Read-only; the message changes only through the Set and Append methods.
        /// </summary>
        public string ErrorMsg
        {
            get { return m_ErrorMsg; }
        }
    }
}
