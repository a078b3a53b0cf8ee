using System;
using EVVETIA.VALDAVIA.BLayer.MellaLin;

namespace EVVETIA.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// Decodes the type and event bytes of lock audit records.
    /// </summary>
    public static class ValdaViaConvert
    {
        /// <summary>
        /// The lock sends the UserTypes value itself (0 Manager ... 8 ExtendedAudit); any other
        /// byte is Unknown.
        /// </summary>
        public static UserTypes LockByteToUserType(byte lockByte)
        {
            if (lockByte <= (byte)UserTypes.ExtendedAudit)
                return (UserTypes)lockByte;
            return UserTypes.Unknown;
        }

        /// <summary>
        /// The event byte is read as AuditEvents5700 only in extended-audit records; events of
        /// other user types, and bytes without a member, give Unknown.
        /// </summary>
        public static AuditEvents5700 ToAuditEvents5700(UserTypes userType, byte eventByte)
        {
            if (userType == UserTypes.ExtendedAudit && Enum.IsDefined(typeof(AuditEvents5700), (int)eventByte))
                return (AuditEvents5700)eventByte;
            return AuditEvents5700.Unknown;
        }
    }
}
