using System;
using System.Resources;
using System.Windows.Forms;
using EVVETIA.VALDAVIA.BLayer.MellaLin;
using EVVETIA.GEN.Tools;
namespace EVVETIA.VALDAVIA.BLayer.MellaLin {
	public class CMellaLin
	{
        private static CMellaLin m_instance = null;
        private static readonly object padlock = new object();
        private SymelorResourceManager m_ResourceManager = null;

        /// <summary>
        /// The lock is taken on every access, so creation happens once even when several threads
        /// ask first at the same time.
        /// </summary>
        public static CMellaLin Instance
        {
            get
            {
                lock (padlock)
                {
                    if (m_instance == null)
                    {
                        m_instance = new CMellaLin();
                    }
                    return m_instance;
                }
            }
        }
        
        /// <summary>
        /// The resource name and the calling assembly are set on the shared SymelorResourceManager
        /// instance, so every later lookup reads this assembly's strings table.
        /// </summary>
        private CMellaLin()
        {
            m_ResourceManager = SymelorResourceManager.Instance;
            m_ResourceManager.ProductStringResource = "EVVETIA.VALDAVIA.BLayer.MellaLin.strings";
            m_ResourceManager.CallingAssembly = System.Reflection.Assembly.GetExecutingAssembly();
        }

        /// <summary>
        /// Any failure of the lookup is rethrown as an AggregateException whose text carries the
        /// token and the inner exception, so callers see which string failed.
        /// </summary>
        public string GetResourceString(string token, eSymelorLanguages langageID)
        {
            try
            {
                return m_ResourceManager.GetString(token, langageID);
            }
            catch(Exception e)
            {
                // in case of internal exception in calling code
                throw new AggregateException("MellaLin.GetResourceString() while getting token '" + token + "' raised exception: \n" + e.ToString());
            }
        }
    }
}
