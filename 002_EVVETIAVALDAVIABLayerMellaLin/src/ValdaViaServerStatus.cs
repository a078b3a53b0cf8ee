/*
 * Tracks two yes/no flags about a server: whether it was found and whether it was started.
 */
using System.Timers;
using EVVETIA.CommonToolBox;
using EVVETIA.CommonToolBox.FileTools;


namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    public class ValdaViaServerStatus
    {
        #region vars

        public bool bServerFound;
        public bool bServerStarted;
        #endregion

        #region constr.
        public ValdaViaServerStatus()
        {
            // Both flags start false because the constructor runs Init.
            Init();
        }
        #endregion

        #region methods
        /// <summary>
        /// Calling Init again clears both flags, so the object is as it was just after
        /// construction.
        /// </summary>
        public void Init()
        {
            bServerFound = false;
            bServerStarted = false;
        }
        #endregion
    }
}
