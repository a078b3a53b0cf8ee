/*
 * Holds a single time-format setting, which starts as Standard because the constructor calls Init.
 */
using System.Timers;
using EVVETIA.CommonToolBox;
using EVVETIA.CommonToolBox.FileTools;


namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    public class ValdaViaConfig
    {
        #region variables

        public ValdaViaTimeFormat eTimeFormat;

        #endregion
        #region constr
        public ValdaViaConfig()
        {
            Init();
        }
        #endregion
        #region methods
        /// <summary>
        /// Calling Init again later puts the format back to Standard.
        /// </summary>
        public void Init()
        {
            eTimeFormat = ValdaViaTimeFormat.Standard;
        }
        #endregion  // methods
    }
}
