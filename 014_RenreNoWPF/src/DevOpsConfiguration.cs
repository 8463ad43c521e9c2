using Microsoft.Extensions.Configuration;
using System;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;
using System.Windows;
namespace RenreNo.WPF
{
    /// <summary>
    /// Provides centralized access to application configuration values.
    /// </summary>
    public partial class DevOpsConfiguration
    {
        /// <summary>
        /// The keys read by the properties below are written out as literals rather than taken from
        /// Parameter. They must match those constants by hand, or a switch maps to a key nothing
        /// reads.
        /// </summary>
        private readonly IConfiguration _Configuration;
        /// <summary>
        /// Initializes a new instance of the <see cref="DevOpsConfiguration"/> class.
        /// </summary>
        /// <param name="configuration">The application configuration source.</param>
        public DevOpsConfiguration(IConfiguration configuration)
        {
            _Configuration = configuration;
        }
        /// <summary>
        /// Gets the underlying configuration instance.
        /// </summary>
        public IConfiguration Configuration => _Configuration;
        /// <summary>
        /// Gets a value indicating whether the application is running in debug mode.
        /// </summary>
        public bool DebugVersion =>
            _Configuration.GetValue("debug", false);
        /// <summary>
        /// Gets the startup profile used for application initialization.
        /// </summary>
        public string StartupProfile =>
            _Configuration.GetValue<string>("profile", "");
        /// <summary>
        /// Gets a value indicating whether application settings should be reset on startup.
        /// </summary>
        public bool ResetSettingsOnStartup =>
            _Configuration.GetValue("reset-settings", false);
        /// <summary>
        /// Gets a value indicating whether fullscreen mode should be used.
        /// </summary>
        public bool UseFullscreen =>
            _Configuration.GetValue("fullscreen", false);
        /// <summary>
        /// Gets a value indicating whether the version check should be skipped.
        /// </summary>
        public bool SkipVersionCheck =>
            _Configuration.GetValue("skip-version-check", false);
        /// <summary>
        /// Gets the router IP address.
        /// </summary>
        public string RouterIP =>
            _Configuration.GetValue("router-ip", "");
        /// <summary>
        /// Gets the router port.
        /// </summary>
        public int RouterPort =>
            _Configuration.GetValue("router-port", 80);
        /// <summary>
        /// Writes all available configuration keys and values to the trace output.
        /// </summary>
        public void PrintParameter()
        {
            var c = Configuration;
            // This check keeps the heading out of the trace when there are no keys. AsEnumerable
            // also yields section keys with a null value, and those print as "key: ".
            if (c.AsEnumerable().Any())
            {
                Trace.TraceInformation("The following configuration keys and values have been set:");
                foreach ((string key, string value) in c.AsEnumerable())
                {
                    Trace.TraceInformation($"{key}: {value}");
                }
            }
        }
        /// <summary>
        /// Builds a dictionary mapping short CLI switches to their full parameter names.
        /// </summary>
        /// <returns>
        /// A dictionary where:
        /// <list type="bullet">
        /// <item><description>
        /// Key = normalized short switch (e.g. "d" → "-d", "rs" → "--rs")
        /// </description></item>
        /// <item><description>
        /// Value = full parameter switch (e.g. "debug")
        /// </description></item>
        /// </list>
        ///
        /// If a parameter defines multiple shortcuts (e.g. skip-version-check → svc, s),
        /// all shortcuts will be mapped individually:
        /// <code>
        /// "--svc" → "skip-version-check"
        /// "-s"    → "skip-version-check"
        /// </code>
        ///
        /// Shortcuts are automatically detected using the pattern:
        /// <c>&lt;Name&gt;Shortcut</c> or <c>&lt;Name&gt;Shortcut1</c>, <c>&lt;Name&gt;Shortcut2</c>, etc.
        ///
        /// Normalization rules:
        /// - Single-character shortcuts are prefixed with a single dash ("-d")
        /// - Multi-character shortcuts are prefixed with double dashes ("--rs")
        ///
        /// This dictionary is intended to be passed as a <c>switchMappings</c> argument
        /// to <c>IConfigurationBuilder.AddCommandLine(..)</c>.
        /// </returns>
        public static Dictionary<string, string> GetSwitchMappings()
        {
            Dictionary<string, string> dict = new();

            // The base names and the shortcuts are collected into one dictionary so that each
            // shortcut can look up its base constant by name. FlattenHierarchy adds nothing for a
            // static class.
            Type type = typeof(Parameter);

            // Collect only constant string parameters
            var consts = type
                .GetFields(BindingFlags.Public | BindingFlags.Static | BindingFlags.FlattenHierarchy)
                .Where(fi => fi.IsLiteral && !fi.IsInitOnly)
                .ToDictionary(x => x.Name, x => x);

            // Regex that matches ANY "*Shortcut<suffix>" pattern
            // Captures: (BaseName)Shortcut(Suffix)
            var regex = ShortcutRegex();

            foreach (var kvp in consts)
            {
                var constName = kvp.Key;
                var field = kvp.Value;

                var shortcutObj = field.GetRawConstantValue();
                // A null or blank constant is skipped. An empty one would otherwise become the
                // bare switch "--".
                if (shortcutObj is not string shortcut || string.IsNullOrWhiteSpace(shortcut))
                    continue;

                // Must match "Name Shortcut(suffix)"
                var match = regex.Match(constName);
                // Base constants such as Debug fail this match, so only shortcut constants go
                // further.
                if (!match.Success)
                    continue;

                // A shortcut with no constant named exactly after its base, for example through a
                // typo, is dropped silently below.
                string baseConstName = match.Groups[1].Value; // e.g. "SkipVersionCheck"

                // Must exist base constant under the same name
                if (!consts.TryGetValue(baseConstName, out var baseFieldInfo))
                    continue;

                // The base value is used unchanged as the configuration key the shortcut maps to.
                var parameterObj = baseFieldInfo.GetRawConstantValue();
                if (parameterObj is not string parameter)
                    continue;

                // Normalize short switch:
                // -d for single char, --rs for multi-letter form
                int dashCount = shortcut.Length == 1 ? 1 : 2;
                // For example, "s" gives "-s" and "reset" gives "--reset". AddCommandLine only
                // accepts mapping keys that start with "-" or "--".
                string normalizedShortSwitch = new string('-', dashCount) + shortcut;

                // This assigns through the indexer rather than calling Add, so if two constants
                // share a shortcut, the one enumerated later replaces the earlier without error.
                // Keys are compared case-sensitively here, while AddCommandLine rejects mappings
                // that differ only in case.
                dict[normalizedShortSwitch] = parameter;
            }

            // Nothing is traced when no shortcut was found, but the empty dictionary is still
            // returned.
            if (dict.Count != 0)
            {
                System.Diagnostics.Trace.TraceInformation("Evaluated shortcuts:");
                foreach (var add in dict)
                {
                    System.Diagnostics.Trace.TraceInformation($"{add.Key} => {add.Value}");
                }
            }

            return dict;
        }
        /// <summary>
        /// Defines available command-line parameter names.
        /// </summary>
        public static class Parameter
        {
            /// <summary>
            /// Enables debug mode.
            /// </summary>
            public const string Debug = "debug";
            /// <summary>
            /// Shortcut for the debug parameter.
            /// </summary>
            public const string DebugShortcut = "d";


            /// <summary>
            /// Specifies the startup profile.
            /// </summary>
            public const string Profile = "profile";
            /// <summary>
            /// Shortcut for the profile parameter.
            /// </summary>
            public const string ProfileShortcut = "p";


            /// <summary>
            /// Resets application settings on startup.
            /// </summary>
            public const string ResetSettings = "reset-settings";
            /// <summary>
            /// Primary shortcut for resetting settings.
            /// </summary>
            public const string ResetSettingsShortcut1 = "reset";
            /// <summary>
            /// Secondary shortcut for resetting settings.
            /// </summary>
            public const string ResetSettingsShortcut2 = "r";


            /// <summary>
            /// Enables fullscreen mode.
            /// </summary>
            public const string Fullscreen = "fullscreen";
            /// <summary>
            /// Shortcut for fullscreen mode.
            /// </summary>
            public const string FullscreenShortcut = "f";


            /// <summary>
            /// Skips version checking during startup.
            /// </summary>
            public const string SkipVersionCheck = "skip-version-check";
            /// <summary>
            /// Primary shortcut for skipping version check.
            /// </summary>
            public const string SkipVersionCheckShortcut1 = "svc";
            /// <summary>
            /// Secondary shortcut for skipping version check.
            /// </summary>
            public const string SkipVersionCheckShortcut2 = "s";


            /// <summary>
            /// Specifies the router IP address.
            /// </summary>
            public const string RouterIP = "router-ip";
            /// <summary>
            /// Shortcut for router IP.
            /// </summary>
            public const string RouterIPShortcut = "rip";


            /// <summary>
            /// Specifies the router port.
            /// </summary>
            public const string RouterPort = "router-port";
            /// <summary>
            /// Shortcut for router port.
            /// </summary>
            public const string RouterPortShortcut = "rport";
        }
        /// <summary>
        /// Greedy \w+ backtracks to the last "Shortcut" in the name, so "ResetSettingsShortcut2"
        /// yields base "ResetSettings" and suffix "2". An empty suffix matches too, and the suffix
        /// is never read.
        /// </summary>
        [GeneratedRegex(@"(\w+)Shortcut(.*)?")]
        private static partial Regex ShortcutRegex();
    }
}
