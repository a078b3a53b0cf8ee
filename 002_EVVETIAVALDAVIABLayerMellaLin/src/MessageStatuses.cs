namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    /// <summary>
    /// Codes 8 to 15 and 35 are unassigned; hex and decimal literals are mixed but form one
    /// ascending sequence.
    /// </summary>
    public enum MessageStatuses
    {
        /// <summary>
        /// The parsed message is valid.
        /// </summary>
        MUNITCOMM_STSERR_SUCCESS = 0,
        /// <summary>
        /// The controller failed to authenticate the CRC delivered from the MUnit. This could be due to 
        /// the command being corrupted as it was being transmitted from the server to the MUnit.
        /// </summary>
        MUNITCOMM_STSERR_CRC = 1,
        /// <summary>
        /// The length of the command delivered from the MUnit does not match the defined length for the command.
        /// </summary>
        MUNITCOMM_STSERR_INV_LEN = 2,
        /// <summary>
        /// The length of the payload from the header does not match the defined length for the command.
        /// </summary>
        MUNITCOMM_STSERR_INV_PAYLOAD_LEN = 3,
        /// <summary>
        /// The lock has a limited transmitting buffer memory equal to the packet size.  
        /// </summary>
        MUNITCOMM_STSERR_TX_OVL = 4,
        
        //Command Errors
        /// <summary>
        /// One of the parameters sent from the MUnit has an invalid value.
        /// </summary>
        MUNITCOMM_STSERR_INV_PARAMETER = 5,
        /// <summary>
        /// Not a defined error.
        /// </summary>
        MUNITCOMM_STSERR_UNKNOWN = 6,
        /// <summary>
        /// The lock did not recognize the defined command in the packet.
        /// </summary>
        MUNITCOMM_STSERR_UNKNOWN_CMD = 7,

        //Scenario Errors
        /// <summary>
        /// The MUnit's ability to login has been suspended by the configuration of the lock.
        /// </summary>
        MUNITCOMM_STSERR_SETRTC = 0x10,
        /// <summary>
        /// The communication has been closed.
        /// </summary>
        MUNITCOMM_STSERR_CONNCLOSED = 0x11,
        /// <summary>
        /// The communications have been locked out.
        /// </summary>
        MUNITCOMM_STSERR_COMMLOCKED = 0x12,
        /// <summary>
        /// The key does not correspond to the lock's ESN.
        /// </summary>
        MUNITCOMM_STSERR_INV_KEY = 0x13,
        /// <summary>
        /// Hex values continue from 0x14, which is 20, up to 0x20, which is 32.
        /// </summary>
        MUNITCOMM_STSERR_CONFIG_STORE = 0x14,
        MUNITCOMM_STSERR_WRONG_LOCKFUNC = 0x15,
        MUNITCOMM_STSERR_INV_NBSCHED = 0x16,
        MUNITCOMM_STSERR_SCHED_RESET = 0x17,
        MUNITCOMM_STSERR_SCHED_STORE = 0x18,
        MUNITCOMM_STSERR_INV_NBHOL = 0x19,
        MUNITCOMM_STSERR_HOL_RESET = 0x1a,
        MUNITCOMM_STSERR_HOL_STORE = 0x1b,
        MUNITCOMM_STSERR_INV_FIRSTUSER = 0x1c,
        MUNITCOMM_STSERR_USER_RESET = 0x1d,
        MUNITCOMM_STSERR_MASTERPIN_STORE = 0x1e,
        MUNITCOMM_STSERR_USER_STORE = 0x1f,
        MUNITCOMM_STSERR_INV_FIRSTCERT = 0x20,
        /// <summary>
        /// Switches to decimal here; 33 follows directly on from 0x20.
        /// </summary>
        MUNITCOMM_STSERR_CERT_RESET = 33,
        MUNITCOMM_STSERR_CERT_STORE = 34,
        /// <summary>
        /// Value 35 is skipped, so 36 follows CERT_STORE at 34.
        /// </summary>
        MUNITCOMM_STSERR_INVALID_CODEPACKET = 36,
        MUNITCOMM_STSERR_STORING_CODE = 37,
        MUNITCOMM_STSERR_CODE_DOES_NOT_FIT = 38,
        MUNITCOMM_STSERR_INVALIDBOOTLOADER = 39,
        MUNITCOMM_STSERR_INVALIDSIGNATURE = 40,
        MUNITCOMM_STSERR_NO_MASTER_FOUND = 41,

        /// <summary>
        /// Indicate to update software that second master pin/card is not allowed.
        /// </summary>
        MNUITCOMM_STSERR_2ND_MASTER_NOT_ALLOWED = 42,

        /// <summary>
        /// Indicate that invalid lower 4 bytes of card data.
        /// </summary>
        MUNITCOMM_STSERR_INV_CARD_DATA_ORDER = 43,
        MUNITCOMM_STSERR_INV_USER_TYPE = 44,
        MUNITCOMM_STSERR_INV_CARD_TYPE = 45,
        MUNITCOMM_STSERR_INV_MASTER_PIN = 46,
        MUNITCOMM_STSERR_INV_USER_START = 47,
        MUNITCOMM_STSERR_INV_NB_HOUR = 48,
        MUNITCOMM_STSERR_INV_LOCK_MODEL = 49,
        MUNITCOMM_STSERR_INV_START_DST = 50,
        MUNITCOMM_STSERR_INV_END_DST = 51,
        MUNITCOMM_STSERR_INV_LOCK_FX = 52,
        MUNITCOMM_STSERR_INV_TAMPER_COUNT = 53,
        MUNITCOMM_STSERR_INV_TAMPER_SHDN = 54,
        MUNITCOMM_STSERR_INV_BUZZER_VOLUME = 55,
        MUNITCOMM_STSERR_INV_UNLOCK_DEL = 56,
        MUNITCOMM_STSERR_INV_PASSAGE_DEL = 57,
        MUNITCOMM_STSERR_INV_USER_PIN_LEN = 58,
        MUNITCOMM_STSERR_INV_FIPS_LEVEL = 59,
        MUNITCOMM_STSERR_INV_MASTER_CRED = 60,

        MUNITCOMM_STSERR_INV_DAYOFWEEK = 61,

        MUNITCOMM_STSERR_SCH_HAS_DAYOFWEEK = 62,

        /// <summary>
        /// Indicate to MU there is 2nd always credential error
        /// when store schedule
        /// </summary>
        MUNITCOMM_STSERR_2ND_ALWAYS_FOUND = 63,

        /// <summary>
        /// error with schedule time
        /// e.g. start time > stop time
        /// or tz has both day time 00:00-23:59 and specific dow
        /// </summary>
        MUNITCOMM_STSERR_INV_SCHEDULE_TIME = 64,

        /// <summary>
        /// Indicate to MU that there is schedule overlap 
        /// </summary>
        MUNITCOMM_STSERR_SCHEDULE_OVERLAP = 65,

        /// <summary>
        /// Codes 66 to 70 continue the schedule, passage and certificate checks without gaps.
        /// </summary>
        MUNITCOMM_STSERR_INV_SCH_CREDENTIALS = 66,
        MUNITCOMM_STSERR_INV_PASSAGE_MODE = 67,
        MUNITCOMM_STSERR_INV_PASSAGE_MODE_ALW = 68,
        MUNITCOMM_STSERR_INV_HOLIDAY_TIMESTAMP = 69,
        MUNITCOMM_STSERR_INV_CERT_KEY_SIZE = 70,
        /// <summary>
        /// This is the highest defined value, 71; any larger status casts to an unnamed value that
        /// Enum.IsDefined rejects.
        /// </summary>
        MUNITCOMM_STSERR_UNKNOWN_STATUS = 71
    }
}
