using System;

namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    /// <summary>
    /// Holds its own message text; the Message member here hides the base property, so the text is
    /// returned only through an ValdaViaException-typed reference.
    /// </summary>
    public class ValdaViaException : Exception
    {
        private string m_Message;

        public ValdaViaException(string msg)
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
