/*
 * Starts the XDHSP message viewer/maker window on a single-threaded apartment thread with visual
 * styles on, and runs it until it closes.
 */
using System;
using System.Windows.Forms;

namespace EVVETIA.VALDAVIA.BLayer.MellaLin.Example
{
    /// <summary>
    /// Opens the XDHSP message viewer/maker window.
    /// </summary>
    static class Program
    {
        [STAThread]
        static void Main()
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            Application.Run(new xDHSPMessageViewerMakerForm());
        }
    }
}
