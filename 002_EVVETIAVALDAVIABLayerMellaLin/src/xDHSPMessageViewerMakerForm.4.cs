using System.Windows.Forms;
using EVVETIA.GEN.Tools;

namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    public partial class xDHSPMessageViewerMakerForm : Form
    {
        /// <summary>
        /// Static, so all instances of this form share one logger reference, which starts as null.
        /// </summary>
        private static LogMessages LogEvent = null;
    }
}
