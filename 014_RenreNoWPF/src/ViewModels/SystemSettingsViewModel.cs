/*
 * Bindable system settings grouped as router, weather, SMS, email and miscellaneous values. Each
 * property raises change notification through SetProperty. Static helpers convert between text and
 * typed values: "1"/"0" as integer booleans, "True"/"False" in any case as VB-style booleans, and
 * integers with a caller-chosen fallback when parsing fails. GetSystemValueText reads the WERTTEXT
 * of a named system entry from the cache carried in a CacheContext.
 */
using System;
using SiMon_Classes;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Models;
using SiMon_Classes;

namespace RenreNo.WPF.ViewModels
{
    public class SystemSettingsViewModel: DevOpsViewModelCacheBase
    {
        public SystemSettingsViewModel(DevOpsCache cache, IMessageService messageService, ILogger logger) : base(cache, messageService, logger)
        {
        }

        /// <summary>
        /// Backing fields; in this class each is read and written only through its property.
        /// </summary>
        private string _FilterText;
        private string _InstanceName;
        private string _TDB;
        private string _Version;

        // RouterBlock
        private bool _IsRouterActive;
        private bool _IsSecureConnection;
        private string _TargetRouter;
        private int _RouterPort;
        private string _RouterAllowedNetworks;

        // Weather
        private bool _IsWeatherServiceActive;
        private string _Weather_Latitude;
        private string _Weather_Longitude;
        /// <summary>
        /// Nullable, so the weather interval can hold no value at all; it matches the int?
        /// ParseInteger overload, whose fallback may be null.
        /// </summary>
        private int? _Weather_Interval;

        // SMS
        private string _SMSUser;
        private string _SMSPassword;
        private string _SMSCustomID;

        // Email
        private string _EmailBox;
        private string _EmailHost;
        private string _EmailPass;
        /// <summary>
        /// Nullable for the same reason as the weather interval: a missing port can stay null
        /// instead of becoming a number.
        /// </summary>
        private int? _EmailPort;
        private bool _EmailSSL;
        private string _EmailUser;

        // Misc
        private bool _ErrorProtocol;
        private bool _IsDBCleanerActive;
        private bool _IsCANCMIReadActive;
        /// <summary>
        /// Backs the CANCMIReadPort property; there is no property named CANCMIPort.
        /// </summary>
        private int _CANCMIPort;
        private bool _IsCANCMIWriteActive;
        private int _CANCMIWritePort;
        private string _RedundanzIP;
        private string _TUDP;
        private string _UDPListen;
        private bool _BACNetSendIAm;
        private int _CPUUsageInterval;

        //++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        // PROPERTIES
        //++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        #region PROPERTIES

        public string FilterText { get => _FilterText; set => SetProperty(ref _FilterText, value); }
        public string InstanceName { get => _InstanceName; set => SetProperty(ref _InstanceName, value); }
        public string TDB { get => _TDB; set => SetProperty(ref _TDB, value); }
        public string Version { get => _Version; set => SetProperty(ref _Version, value); }

        // RouterBlock
        public bool IsRouterActive { get => _IsRouterActive; set => SetProperty(ref _IsRouterActive, value); }
        public bool IsSecureConnection { get => _IsSecureConnection; set => SetProperty(ref _IsSecureConnection, value); }
        public string TargetRouter { get => _TargetRouter; set => SetProperty(ref _TargetRouter, value); }
        public int RouterPort { get => _RouterPort; set => SetProperty(ref _RouterPort, value); }
        public string RouterAllowedNetworks { get => _RouterAllowedNetworks; set => SetProperty(ref _RouterAllowedNetworks, value); }

        // Weather
        public bool IsWeatherServiceActive { get => _IsWeatherServiceActive; set => SetProperty(ref _IsWeatherServiceActive, value); }
        public string Weather_Latitude { get => _Weather_Latitude; set => SetProperty(ref _Weather_Latitude, value); }
        public string Weather_Longitude { get => _Weather_Longitude; set => SetProperty(ref _Weather_Longitude, value); }
        public int? Weather_Interval { get => _Weather_Interval; set => SetProperty(ref _Weather_Interval, value); }

        // SMS
        public string SMSUser { get => _SMSUser; set => SetProperty(ref _SMSUser, value); }
        public string SMSPassword { get => _SMSPassword; set => SetProperty(ref _SMSPassword, value); }
        public string SMSCustomID { get => _SMSCustomID; set => SetProperty(ref _SMSCustomID, value); }

        // Email
        public string EmailBox { get => _EmailBox; set => SetProperty(ref _EmailBox, value); }
        public string EmailHost { get => _EmailHost; set => SetProperty(ref _EmailHost, value); }
        public string EmailPass { get => _EmailPass; set => SetProperty(ref _EmailPass, value); }
        public int? EmailPort { get => _EmailPort; set => SetProperty(ref _EmailPort, value); }
        public bool EmailSSL { get => _EmailSSL; set => SetProperty(ref _EmailSSL, value); }
        public string EmailUser { get => _EmailUser; set => SetProperty(ref _EmailUser, value); }

        // Misc
        public bool ErrorProtocol { get => _ErrorProtocol; set => SetProperty(ref _ErrorProtocol, value); }
        public bool IsDBCleanerActive { get => _IsDBCleanerActive; set => SetProperty(ref _IsDBCleanerActive, value); }
        public bool IsCANCMIReadActive { get => _IsCANCMIReadActive; set => SetProperty(ref _IsCANCMIReadActive, value); }
        public int CANCMIReadPort { get => _CANCMIPort; set => SetProperty(ref _CANCMIPort, value); }
        public bool IsCANCMIWriteActive { get => _IsCANCMIWriteActive; set => SetProperty(ref _IsCANCMIWriteActive, value); }
        public int CANCMIWritePort { get => _CANCMIWritePort; set => SetProperty(ref _CANCMIWritePort, value); }
        public string RedundanzIP { get => _RedundanzIP; set => SetProperty(ref _RedundanzIP, value); }
        public string TUDP { get => _TUDP; set => SetProperty(ref _TUDP, value); }
        public string UDPListen { get => _UDPListen; set => SetProperty(ref _UDPListen, value); }
        public bool BACNetSendIAm { get => _BACNetSendIAm; set => SetProperty(ref _BACNetSendIAm, value); }
        public int CPUUsageInterval { get => _CPUUsageInterval; set => SetProperty(ref _CPUUsageInterval, value); }

        #endregion

        //++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        // METHODS
        //++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        #region METHODS

        static bool GetIntBoolValue(string textValue)
        {
            // True only for the exact text "1". Null, "", " 1", "01" and "true" all give false.
            return (string.Equals(textValue, "1"));
        }

        static bool GetBoolBoolValue(string textValue)
        {
            // Same rule as GetIntBoolValue: only the exact text "1" is true.
            return (string.Equals(textValue, "1"));
        }

        static string GetStringValue(bool boolValue)
        {
            // Inverse of the "1" check: true gives "1" and false gives "0". A round trip through
            // GetIntBoolValue therefore turns any text other than "1" into "0".
            return boolValue ? "1" : "0";
        }

        static int? ParseInteger(string input, int? unableToParseValue)
        {
            // The fallback may be null, so a caller can tell a failed parse apart from a real
            // value. ParseInteger("x", null) selects this overload and returns null.
            if (TryParseInteger(input, out int result))
                return result;

            return unableToParseValue;
        }

        static int ParseInteger(string input, int unableToParseValue)
        {
            // Non-null overload chosen when the fallback is an int. Example: ParseInteger("42", 0)
            // gives 42, while ParseInteger("abc", 5) and ParseInteger("", 5) give 5.
            if (TryParseInteger(input, out int result))
                return result;

            return unableToParseValue;
        }

        static bool TryParseInteger(string input, out int result)
        {
            // Blank input skips int.TryParse entirely. Otherwise int.TryParse accepts a sign and
            // surrounding whitespace, uses the current culture, and fails on overflow such as
            // "3000000000".
            if (!string.IsNullOrWhiteSpace(input) &&
                int.TryParse(input, out result))
                return true;

            // Needed because the short-circuit can skip int.TryParse, which would leave the out
            // parameter unassigned.
            result = 0;
            return false;
        }

        #region IntegerBool

        static bool ParseIntegerAsBool(string input, bool unableToParseValue)
        {
            // Falls back when the text is not exactly "1" or "0". Example: ParseIntegerAsBool("2",
            // true) gives true, and ParseIntegerAsBool("0", true) gives false.
            if (TryParseIntegerAsBool(input, out bool result))
                return result;

            return unableToParseValue;
        }

        static bool? ParseIntegerAsBool(string input, bool? unableToParseValue)
        {
            // Nullable overload, so a failed parse can return null instead of a default value.
            if (TryParseIntegerAsBool(input, out bool result))
                return result;

            return unableToParseValue;
        }

        static bool TryParseIntegerAsBool(string input, out bool resultValue)
        {
            if (!string.IsNullOrWhiteSpace(input))
            {
                // Exact, ordinal-style matches only: "1" is true and "0" is false. Text such as "
                // 1" or "true" falls through to the failure path.
                if (string.Equals(input, "1"))
                {
                    resultValue = true;
                    return true;
                }
                if (string.Equals(input, "0"))
                {
                    resultValue = false;
                    return true;
                }
            }

            resultValue = false;
            return false;
        }

        #endregion

        #region VBStringBool

        static bool ParseVBStringAsBool(string input, bool unableToParseValue)
        {
            // Returns the fallback unless the text is "true" or "false" in any letter case; "1"
            // and "0" are not accepted here.
            if (TryParseVBStringAsBool(input, out bool result))
                return result;

            return unableToParseValue;
        }

        static bool? ParseVBStringAsBool(string input, bool? unableToParseValue)
        {
            if (TryParseVBStringAsBool(input, out bool result))
                return result;

            return unableToParseValue;
        }

        /// <summary>
        /// Parses a VB string as a boolean. VB6 had booleans saved as False or True as strings.
        /// </summary>
        /// <param name="input">The input we try to parse.</param>
        /// <param name="resultValue">The result when the input could be parsed successfully.</param>
        /// <returns>True when the input could be parsed to a boolean and false otherwise.</returns>
        static bool TryParseVBStringAsBool(string input, out bool resultValue)
        {
            if (!string.IsNullOrWhiteSpace(input))
            {
                // The comparison ignores case, so "True", "TRUE" and "true" all parse as true.
                if (string.Equals(input, "true", StringComparison.OrdinalIgnoreCase))
                {
                    resultValue = true;
                    return true;
                }
                if (string.Equals(input, "false", StringComparison.OrdinalIgnoreCase))
                {
                    resultValue = false;
                    return true;
                }
            }

            resultValue = false;
            return false;
        }

        #endregion

        static string GetSystemValueText(string bez, ref CacheContext context)
        {
            // The system entry is looked up by the bez text.
            clsXNSystemBase? c = context.cache.GetXNSystemEntry(bez);
            // Returns null when no entry exists for bez, because of the null-conditional access.
            return c?.WERTTEXT;
        }
        /// <summary>
        /// Holds the cache that GetSystemValueText queries; that method takes it by reference.
        /// </summary>
        struct CacheContext
        {
            public DevOpsCache cache;
        }
        #endregion
    }
}
