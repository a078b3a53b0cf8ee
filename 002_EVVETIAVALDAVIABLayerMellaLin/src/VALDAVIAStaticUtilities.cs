using System;
using System.Windows.Forms;

namespace EVVETIA.VALDAVIA.BLayer.MellaLin       
{
    /// <summary>
    /// Shared limits, schedule names and formatting helpers used across the clients and the server.
    /// </summary>
    public class VALDAVIAStaticUtilities
    {
        public static readonly int MAX_SCHEDULES = 16;
        public static readonly int MAX_HOLIDAYS = 32;
        /// <summary>
        /// Arrays are sized six larger than the user maximums.
        /// </summary>
        public static readonly int MAX_ARRAY_SCHEDULES = MAX_SCHEDULES + 6;
        public static readonly int MAX_ARRAY_HOLIDAYS = MAX_HOLIDAYS + 6;

        public static readonly int MAX_DOORS_IN_DOORGROUP = 3000;
        private static readonly int MAX_USERS_IN_DOOR = 3000;
        private static readonly int MAX_USERS_IN_10K_ENABLED_DOOR = 10000;
        public static readonly int MAX_USERS_IN_USERGROUP = 5000; 
        public static readonly int MAX_ACCESSGROUPS = 1000;
        public static readonly int MAX_ACCESS_SCEDULES_IN_ACCESSGROUP = 3000;

        public static readonly string ALWAYS_SCHEDULE_NAME = "ALWAYS";
        public static readonly string SOLITAIRE_ALWAYS_SCHEDULE_NAME = "ALWAYS {!}";
        public static readonly string NEVER_SCHEDULE_NAME = "NEVER";
        /// <summary>
        /// These IDs tie the ALWAYS and special schedules to fixed database rows.
        /// </summary>
        public static readonly int ALWAYS_SCHEDULE_ID = 1;
        public static readonly int SPECIAL_SCHEDULE_ID = 2;

        public static readonly int MAX_HOLIDAY_DAYS = 365;
        public static readonly int SQL_SUCCESS = 0;
        public static readonly TimeSpan MIDNIGHT_AM = new TimeSpan(0, 0, 0);
        /// <summary>
        /// 23:59 serves as the day's end, because a TimeSpan time of day cannot hold 24:00.
        /// </summary>
        public static readonly TimeSpan MIDNIGHT_PM = new TimeSpan(23, 59, 0);
        public static readonly TimeSpan ZERO_TIME = new TimeSpan(0, 0, 0, 0);
        public static readonly TimeSpan FULL_DAY = new TimeSpan(1, 0, 0, 0);
        public static readonly string STRING_ALL_USER_GROUPS = "All Departments";
        public static readonly string STRING_ALL_ACCESS_GROUPS = "All Access Groups";
        public static readonly string STRING_ALL_DOOR_GROUPS = "All Door Groups";
        public static readonly string STRING_ALL_USER_TYPES = "All User Types";
        public static readonly string STRING_ALL_SCHEDULES = "All Schedules";
        public static readonly string STRING_ALL_HOLIDAYS = "All Holidays/Vacations";
        public static readonly string STRING_ALL_OPERATORS = "All Operators";
        public static readonly string STRING_ALL_REPORTS = "All Reports";

        /// <summary>
        /// Helper method for setting a progress bar value with validation
        /// </summary>
        /// <param name="val">value to insert</param>
        /// <param name="pb">progressbar</param>
        /// <returns>True if value is within min and max</returns>
        public static bool SetProgressBarValue(int val, ref ProgressBar pb)
        {
            bool retVal = false;

            if(val < pb.Minimum)
            {
                pb.Value = pb.Minimum;
            }
            else if(val > pb.Maximum)
            {
                pb.Value = pb.Maximum;
            }
            else
            {
                pb.Value = val;
                retVal = true;
            }
            return retVal;
        }
        
        /// <summary>
        /// This function will format a .NET format time into a format 
        /// that the user has selected as their preference.
        /// </summary>
        /// <param name="inTime">TimeSpan from the Collection</param>
        /// <param name="eTimeSetting">The format that the user has selected in config</param>
        /// <returns>A formatted string containing the formatted time</returns>
        public static string FormatTimeWithConfig(TimeSpan inTime, ValdaViaTimeFormat eTimeSetting)
        {
            string sTime = String.Empty;
            DateTime convT = new DateTime(2000,1,1,inTime.Hours, inTime.Minutes, 0);
            
            switch (eTimeSetting)
            {
                case ValdaViaTimeFormat.Standard:
                    sTime = convT.ToString("HH:mm");
                    break;
                case ValdaViaTimeFormat.AMPM:
                    sTime = convT.ToString("hh:mm");
                    // The AM or PM suffix comes from the hour, for example 13:05 gives 01:05 PM.
                    if (inTime.Hours < 12) sTime += " AM"; else sTime += " PM";
                    break;
            }
            return sTime;
        }

        /// <summary>
        /// This function will format a .NET date into a format
        /// that the user has selected as their preference.
        /// </summary>
        /// <param name="inDate">DateTime from the Collection</param>
        /// <param name="eTimeSetting">The format that the user has selected in config</param>
        /// <returns>A formatted string containing the formatted date</returns>
        public static string FormatDateWithConfig(DateTime inDate, ValdaViaDateFormat eTimeSetting)
        {
            string sDate = string.Empty;
            switch(eTimeSetting)
            {
                case ValdaViaDateFormat.Standard:
                    sDate = inDate.ToString("MM/dd/yyyy");
                    break;
            }
            return sDate;
        }

       /// <summary>
       /// This function will return a green color for true and a coral color for false.
       /// </summary>
       /// <param name="bVal">True or false value from Collection</param>
       /// <returns></returns>
       public static System.Drawing.Color GetColor(bool bVal)
        {
            if (bVal) return System.Drawing.Color.LightGreen; else return System.Drawing.Color.LightCoral;
        }

        public static string ConcatLast_FirstNames(string LastName, string FirstName)
        {
            return LastName + ", " + FirstName;
        }

        /// <summary>
        /// Joins with a comma even in first-then-last order, for example Ann, Lee.
        /// </summary>
        public static string ConcatFirst_LastNames(string FirstName, string LastName)
        {
            return FirstName + ", " + LastName;

        }

        /// <summary>
        /// This method checks the argument string for spaces only. Returns true if the string contains spaces only
        /// </summary>
        /// <param name="inString"></param>
        /// <returns></returns>
        public static bool HasSpacesOnly(string inString)
        {
            bool bSpaces = true; // empty string is considered to have spaces only
            bool bFinished = false;
            int i = 0;
            try
            {
                while (i < inString.Length && !bFinished)
                {
                    char c = inString[i];
                    if (c != ' ')
                    {
                        bFinished = true;
                        bSpaces = false;
                    }
                    else
                    {
                        i++;
                    }
                }
            }
            catch (Exception e)
            {
                throw e;
            }
            finally
            {
            }
            return bSpaces;
        }

        // standardized helper methods to facilitate parameterized code
        public static int GetMaxUsersForCurrentLockType(LockType LockTypeID, ref string maxUsersString, string fwVersion)
        {
            int MaxUsersOut = GetMaxUsersForCurrentLockType(Convert.ToInt32(LockTypeID), fwVersion);
            maxUsersString = MaxUsersOut.ToString();
            return MaxUsersOut;
        }
        public static int GetMaxUsersForCurrentLockType(int LockTypeID, ref string maxUsersString, string fwVersion)
        {
            int MaxUsersOut = GetMaxUsersForCurrentLockType(LockTypeID, fwVersion);
            maxUsersString = MaxUsersOut.ToString();
            return MaxUsersOut;
        }
        public static int GetMaxUsersForCurrentLockType(LockType LockTypeID, string fwVersion)
        {
            return GetMaxUsersForCurrentLockType(Convert.ToInt32(LockTypeID), fwVersion);
        }
        /// <summary>
        /// Only the 7900 Prox and 7900 Smart locks get 10000 users; all others get 3000. The
        /// firmware version is not used.
        /// </summary>
        public static int GetMaxUsersForCurrentLockType(int LockTypeID, string fwVersion)
        {
            int MaxUsersOut = MAX_USERS_IN_DOOR;
            if ((LockTypeID == Convert.ToInt32(LockType.ValdaVia7900Prox)) ||
                (LockTypeID == Convert.ToInt32(LockType.ValdaVia7900Smrt)))
                MaxUsersOut = MAX_USERS_IN_10K_ENABLED_DOOR;
            return MaxUsersOut;
        }
    }
}
