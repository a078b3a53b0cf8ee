/*
 * Lock models are numbered implicitly from NoSelection at 0 to ValdaVia7900Prox at 25, each with a
 * display label. Because numbering is implicit, inserting or removing a member shifts the number
 * of every later member.
 */
using EVVETIA.GEN.Tools;

namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    public enum LockType
    {
        [StringValue("No Selection")]       NoSelection = 0,
        [StringValue("E-Plex 5800")]        ValdaVia5800,
        [StringValue("E-Plex 5700")]        ValdaVia5700,
        [StringValue("E-Plex 5200")]        ValdaVia5200,
        [StringValue("E-Plex 3700")]        ValdaVia3700,
        [StringValue("E-Plex 3200")]        ValdaVia3200,
        [StringValue("E-Plex 5600")]        ValdaVia5600,
        [StringValue("E-Plex 3600")]        ValdaVia3600,
        [StringValue("E-Plex 6200")]        ValdaVia6200,
        [StringValue("E-Plex 6600")]        ValdaVia6600,
        [StringValue("E-Plex 6700")]        ValdaVia6700,
        [StringValue("Solitaire 950")]      Solitaire950,
        [StringValue("Solitaire 970")]      Solitaire970,
        [StringValue("Solitaire RAC")]      SolitaireCardReader,
        [StringValue("Solitaire Exit Trim")]SolitaireExitTrim,
        /// <summary>
        /// ValdaVia7100 is 15, just before the 7150 to 7171 run at 16 to 20.
        /// </summary>
        [StringValue("E-Plex 7100")]        ValdaVia7100,
        /// <summary>
        /// ValdaVia7150 to ValdaVia7171 take 16 to 20, while FirmwareMagLockType numbers the same models
        /// 1 to 5.
        /// </summary>
        [StringValue("E-Plex 7150")]        ValdaVia7150,
        [StringValue("E-Plex 7151")]        ValdaVia7151,
        [StringValue("E-Plex 7152")]        ValdaVia7152,
        [StringValue("E-Plex 7170")]        ValdaVia7170,
        [StringValue("E-Plex 7171")]        ValdaVia7171,
        /// <summary>
        /// ValdaVia7175RAC is 21. Solitaire850 at 22 comes after the E-Plex models, not with the
        /// other Solitaire entries at 11 to 14.
        /// </summary>
        [StringValue("E-Plex 7175 RAC")]    ValdaVia7175RAC,
        [StringValue("Solitaire 850")]      Solitaire850, 
        [StringValue("E-Plex Exit Trim")]   ValdaViaExitTrim,
        /// <summary>
        /// ValdaVia7900Smrt at 24 and ValdaVia7900Prox at 25 are the highest values.
        /// </summary>
        [StringValue("E-Plex E7900 Smart")]  ValdaVia7900Smrt,
        [StringValue("E-Plex E7900 Prox")]   ValdaVia7900Prox
    }
}
