using System;

namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    /// <summary>
    /// Holds its own message text, which is also passed to the base, so the text is returned
    /// through an Exception-typed reference too.
    /// </summary>
    public class ValdaViaException : Exception
    {
        private string m_Message;

        public ValdaViaException(string msg) : base(msg)
        {
            m_Message = msg;
        }
        
        public string Message
        {
            get
            {
                return m_Message;
            }
        }
    }
}
