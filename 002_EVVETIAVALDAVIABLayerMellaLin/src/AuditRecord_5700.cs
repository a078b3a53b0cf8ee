using System;
using EVVETIA.VALDAVIA.BLayer.MellaLin;
using EVVETIA.Wireless.BLayer.WirelessTools;

namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    /// <summary>
    /// Length limits shared by lock record parsers. PINs are packed BCD, so eight digits fit in
    /// four bytes.
    /// </summary>
    public abstract class LockRecordBase5700
    {
        protected const byte MasterPINLengthMin = 4;   // four digits
        protected const byte MasterPINLengthMax = 8;   // eight digits. since we are using BCD, this will be a total of 4 bytes

        protected const byte UserPINLengthMin = 4;     // four digits
        protected const byte UserPINLengthMax = 8;     // eight digits. since we are using BCD, this will be a total of 4 bytes
        public const int MaxPINLength = UserPINLengthMax;
        protected const int ProxTokenIDLength = 11;    //max. 8 for prox-tag; from CT600, max. 11 for MB
        protected const int UserFlagsLength = 2;       // Two Bytes for information whether Alarm;

        public abstract bool ParseBufferData(byte[] data);
    }

  
    
    /// <summary>
    /// Decodes one audit record read from a lock: user type, event, PIN or card ID, timestamp and
    /// an optional card sequence number.
    /// </summary>
    public class AuditRecord_5700 : LockRecordBase5700
    {
        AuditEvents5700 m_AuditEvent;
        int m_RawAuditData;

        int m_cardSeqNo;
        int m_magUserID;
        UInt32 m_UserPIN;
        UInt32 m_TimeStamp;
        UserTypes m_UserType;   // Mode of Access - Card or PIN

        public AuditRecord_5700()
        {
            m_AuditEvent = AuditEvents5700.Unknown;
            // 0x7FFFFFFF is the largest value that UserPIN can return without falling into the -1
            // case.
            m_UserPIN = 0x7FFFFFFF;    // 7 cuz 8 gets parsed as negative on the UI calling the conversion func
            m_TimeStamp = 0;
            m_UserType = UserTypes.Unknown;
            m_RawAuditData = 0;
            m_magUserID = 0;
            m_cardSeqNo = 0;
        }

        public AuditEvents5700 AuditEvent
        {
            get { return m_AuditEvent; }
        }

        public int cardSeqNo
        {
            get { return m_cardSeqNo; }
            set { m_cardSeqNo = value; }
        }

        public int magUserID
        {
            get { return m_magUserID; }
            set { m_magUserID = value; }
        }

        public int UserPIN
        {
            // Values above int.MaxValue, such as the all-0xFF "no PIN" marker, are reported as -1.
            get
            {
                if (m_UserPIN > int.MaxValue)
                {
                    return -1;
                }
                else
                {
                    return Convert.ToInt32(m_UserPIN);
                }
            }
            // A negative value makes Convert.ToUInt32 throw OverflowException, so -1 cannot be
            // stored back.
            set { m_UserPIN = Convert.ToUInt32(value); }
        }

        public DateTime EventTime
        {
            // The timestamp counts seconds from 2000-01-01 and has an unspecified DateTimeKind.
            // Example: 86400 gives 2000-01-02 00:00.
            get
            {
                DateTime Origin = new DateTime(2000, 1, 1);
                TimeSpan TimeOffset = new TimeSpan((long)m_TimeStamp * TimeSpan.TicksPerSecond);   // seconds to 100 ns

                return Origin + TimeOffset;
            }
        }

        public UserTypes UserType
        {
            get { return (m_UserType); }
        }

        public int RawAuditData
        {
            get { return (m_RawAuditData); }
        }
        
        
        /// <summary>
        /// This is the same layout as ParseBufferData shifted three bytes later: type at 3, event
        /// at 4, PIN at 5-8, time at 9-12. The card sequence is still read at 14-16, as in the
        /// other layout. No length check is made, so a short array throws IndexOutOfRangeException,
        /// and the method always returns true.
        /// </summary>
        public bool ParseBufferDataLegacy(byte[] data)
        {
            int i;

            // The user type is decoded first because the event mapping depends on it.
            m_UserType = ValdaViaConvert.LockByteToUserType(data[3]);
            m_AuditEvent = ValdaViaConvert.ToAuditEvents5700(m_UserType, data[4]);   // temporary to decouple from old lock F/W

            // save the raw data for future use
            m_RawAuditData = Convert.ToInt32((data[3] * 256) + data[4]);

            // handle NULL PIN entries
            if ((data[5] == 0xFF) && (data[6] == 0xFF) && (data[7] == 0xFF) && (data[8] == 0xFF))
            {
                // This is the "no PIN" marker. The magnetic-stripe ID is cleared so the record
                // does not carry stale data.
                m_UserPIN = 0xFFFFFFFF;
                m_magUserID = 0;
            }
            else
            {
                // store PIN or MagStripe User ID as is to preserve PIN lengths
                m_magUserID = Convert.ToInt32(data[5]);
                m_magUserID *= 256;
                m_magUserID += Convert.ToInt32(data[6]);
                m_magUserID *= 256;
                m_magUserID += Convert.ToInt32(data[7]);
                m_magUserID *= 256;
                m_magUserID += Convert.ToInt32(data[8]);

                UInt32 PINTemp = 0;

                for (i = 5; i <= 8; i++)
                {
                    PINTemp *= 256;
                    PINTemp += Convert.ToUInt32(data[i]);
                }

                m_UserPIN = 0;

                // This unpacks eight BCD nibbles, most significant first, into a decimal number.
                // Example: bytes 12 34 56 78 give 0x12345678, which becomes 12345678. Leading zero
                // digits are not kept, so 0012 becomes 12.
                for (i = 0; i < 8; i++)
                {
                    // store 4-bit BCD values in 32-bit container

                    m_UserPIN *= 10;
                    m_UserPIN += (PINTemp / 0x10000000);

                    // shift left by 4-bits
                    PINTemp %= 0x10000000;
                    PINTemp *= 0x10;
                }
            }

            m_TimeStamp = 0;
            for (i = 9; i <= 12; i++)
            {
                m_TimeStamp *= 256;
                m_TimeStamp += Convert.ToUInt32(data[i]);
            }

            if (m_UserType == UserTypes.ExtendedAudit)
            {
                if (m_AuditEvent == AuditEvents5700.MasterCardFirstCard)
                {
                    switch (data[14])
                    {
                        case 1:     // new format
                            m_cardSeqNo = Convert.ToInt32(data[15]);
                            m_cardSeqNo *= 256;
                            m_cardSeqNo += Convert.ToInt32(data[16]);
                            break;
                        case 2:     // z format
                            break;
                        case 3:     // Invalid MC Format
                            break;
                        default:
                            break;
                    }
                }
            }
            return(true); 
        }

        /// <summary>
        /// Current layout: byte 0 is the user type, byte 1 the event, bytes 2-5 the PIN or stripe
        /// ID (big-endian), bytes 6-9 the seconds since 2000, and bytes 14-16 the card-sequence
        /// data. No length check is made and the method always returns true.
        /// </summary>
        public override bool ParseBufferData(byte[] data)
        {
            int i;

            m_UserType = ValdaViaConvert.LockByteToUserType(data[0]);
            m_AuditEvent = ValdaViaConvert.ToAuditEvents5700(m_UserType, data[1]);   // temporary to decouple from old lock F/W

            // save the raw data for future use
            m_RawAuditData = Convert.ToInt32((data[0] * 256) + data[1]);

            // handle NULL PIN entries
            if ((data[2] == 0xFF) && (data[3] == 0xFF) && (data[4] == 0xFF) && (data[5] == 0xFF))
            {
                m_UserPIN = 0xFFFFFFFF;
                m_magUserID = 0;
            }
            else
            {
                // store PIN or MagStripe User ID as is to preserve PIN lengths
                m_magUserID = Convert.ToInt32(data[2]);
                m_magUserID *= 256;
                m_magUserID += Convert.ToInt32(data[3]);
                m_magUserID *= 256;
                m_magUserID += Convert.ToInt32(data[4]);
                m_magUserID *= 256;
                m_magUserID += Convert.ToInt32(data[5]);

                UInt32 PINTemp = 0;

                for (i = 2; i <= 5; i++)
                {
                    PINTemp *= 256;
                    PINTemp += Convert.ToUInt32(data[i]);
                }

                m_UserPIN = 0;

                for (i = 0; i < 8; i++)
                {
                    // store 4-bit BCD values in 32-bit container

                    m_UserPIN *= 10;
                    m_UserPIN += (PINTemp / 0x10000000);

                    // shift left by 4-bits
                    PINTemp %= 0x10000000;
                    PINTemp *= 0x10;
                }
            }

            m_TimeStamp = 0;
            // The timestamp is big-endian. Example: 00 01 51 80 gives 86400 seconds.
            for (i = 6; i <= 9; i++)
            {
                m_TimeStamp *= 256;
                m_TimeStamp += Convert.ToUInt32(data[i]);
            }

            if (m_UserType == UserTypes.ExtendedAudit)
            {
                if (m_AuditEvent == AuditEvents5700.MasterCardFirstCard)
                {
                    // Only format 1 carries a sequence number, stored big-endian in bytes 15-16.
                    // For every other format m_cardSeqNo keeps its earlier value.
                    switch (data[14])
                    {
                        case 1:     // new format
                            m_cardSeqNo = Convert.ToInt32(data[15]);
                            m_cardSeqNo *= 256;
                            m_cardSeqNo += Convert.ToInt32(data[16]);
                            break;
                        case 2:     // z format
                            break;
                        case 3:     // Invalid MC Format
                            break;
                        default:
                            break;
                    }
                }
            }
            return(true); 
        }
        
    }
}
