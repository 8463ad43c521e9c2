using RenreNo.WPF.Models;
using System.Collections.Generic;

namespace RenreNo.WPF.Business
{
    /// <summary>
    /// Provides helper methods for creating, populating, and syncing settings-menu items
    /// with macro parameter values.
    /// </summary>
    /// <typeparam name="T">The macro type (e.g. <see cref="SiMon_Classes.clsMacro"/> or <see cref="SiMon_Classes.clsMacroVorlage"/>), which must implement <see cref="SiMon_Classes.IParamName"/>.</typeparam>
    internal class MacroParamHelper<T>
    where T : SiMon_Classes.IParamName
    {
        /// <summary>
        /// Keys are 1-based parameter IDs; the dictionary is shared with the caller, not copied, so
        /// changes here show in the caller's items.
        /// </summary>
        private readonly Dictionary<int, SettingsMenuItem> _ParamMenuItems;


        /// <summary>
        /// Initializes a new <see cref="MacroParamHelper{T}"/> that wraps an existing dictionary
        /// of settings-menu items.
        /// </summary>
        public MacroParamHelper(Dictionary<int, SettingsMenuItem> paramMenuItems)
        {
            _ParamMenuItems = paramMenuItems;
        }

        #region Static methods
        /// <summary>
        /// Two-digit padding gives names ParamName01 through ParamName10, which keeps them in order
        /// when sorted as text.
        /// </summary>
        private static readonly string _ParamIDFormat = "ParamName{0:00}";

        /// <summary>
        /// Creates a set of empty settings-menu items, one per macro parameter.
        /// </summary>
        /// <returns>A dictionary mapping 1-based parameter IDs to initialized <see cref="SettingsMenuItem"/> instances.</returns>
        public static Dictionary<int, SettingsMenuItem> CreateSettingsMenuItems(int amount)
        {
            var result = new Dictionary<int, SettingsMenuItem>();
            // IDs start at 1, so an amount of 3 yields keys 1, 2 and 3; zero or a negative amount
            // yields an empty dictionary.
            for (int i = 0; i < amount; i++)
            {
                AddNewSettingsMenuItem(i + 1, ref result);
            }
            return result;

            static void AddNewSettingsMenuItem(int id, ref Dictionary<int, SettingsMenuItem> result)
            {
                result.Add(id, new SettingsMenuItem() { Name = string.Format(_ParamIDFormat, id) });
            }
        }

        #endregion

        #region Settingsmenu items

        /// <summary>
        /// Reads parameter values from <paramref name="item"/> and assigns them to the
        /// corresponding settings-menu items.
        /// </summary>
        public void SetMenuItemValuesFromItemParamValues(T item)
        {
            // The reset runs first so values from a previously shown item do not survive where the
            // new item has none.
            ResetMenuItemParamValues();
            // The range is fixed at 1 to 10 whatever the dictionary holds; IDs without a menu item
            // are skipped.
            for (int paramID = 1; paramID <= 10; paramID++)
            {
                string value = item.GetParamValue(paramID);
                SetMenuItemParam(paramID, value);
            }
        }

        /// <summary>
        /// Populates settings-menu items from a pre-built key-value mapping.
        /// All items are reset to <c>null</c> before applying the supplied values.
        /// </summary>
        /// <param name="keyValues">A dictionary whose keys are parameter IDs and whose values are the parameter contents.</param>
        public void OverwriteMenuItemValues(Dictionary<int, string> keyValues)
        {
            // Any ID outside 1 to 10 in keyValues throws midway, after the reset, leaving earlier
            // entries applied.
            ResetMenuItemParamValues();
            foreach (KeyValuePair<int, string> kv in keyValues)
            {
                SetMenuItemParam(kv.Key, kv.Value);
            }
        }

        /// <summary>
        /// Sets the selected choice for a single settings-menu item by parameter ID.
        /// </summary>
        /// <param name="paramID">1-based parameter ID to update.</param>
        /// <param name="paramValue">The value to set on the <see cref="SettingsMenuItem"/>.</param>
        /// <exception cref="System.ArgumentOutOfRangeException">Thrown when <paramref name="paramID"/> is outside the supported range (1 to 10).</exception>
        public void SetMenuItemParam(int paramID, string paramValue)
        {
            // The range is checked before the lookup, so an out-of-range ID throws even if the
            // dictionary has that key.
            if (paramID < 1 || 10 < paramID) throw new System.ArgumentOutOfRangeException($"{nameof(paramID)} must be between 1 and 10, but was: {paramID}");
            if (_ParamMenuItems.TryGetValue(paramID, out var paramMenuItem))
            {
                if (paramMenuItem is null) return;
                paramMenuItem.SelectedChoice = paramValue;
            }
        }

        #endregion

        /// <summary>
        /// Writes the currently selected (checked) choice of each settings-menu item
        /// back into the corresponding parameter of <paramref name="item"/>.
        /// </summary>
        public void SetItemParamValuesFromMenuItemValues(T item)
        {
            for (int paramID = 1; paramID <= 10; paramID++)
            {
                if (_ParamMenuItems.TryGetValue(paramID, out var paramMenuItem))
                {
                    // A null entry stops the loop, so later parameters are not written back to the
                    // item.
                    if (paramMenuItem is null) return;
                    // A choice that is not a string is written back as null.
                    var paramValue = paramMenuItem.SelectedChoice as string;
                    item.SetParamValue(paramID, paramValue);
                }
            }
        }

        /// <summary>
        /// Applies an explicit key-value set of parameter overrides directly onto <paramref name="item"/>.
        /// </summary>
        public void SetItemParamValues(T item, Dictionary<int, string> paramKeyVals)
        {
            // IDs are passed through without a range check; any validation is left to the item's
            // SetParamValue.
            foreach (KeyValuePair<int, string> kv in paramKeyVals)
            {
                var paramID = kv.Key;
                var paramValue = kv.Value;
                item.SetParamValue(paramID, paramValue);
            }
        }

        /// <summary>
        /// Sets the <see cref="SettingsMenuItem.SelectedChoice"/> of every settings-menu item to <c>null</c>,
        /// i.e. removes any selected choice.
        /// </summary>
        public void ResetMenuItemParamValues()
        {
            foreach (var keyValue in _ParamMenuItems)
            {
                // A null entry in the dictionary throws here, unlike the null checks in the other
                // methods.
                keyValue.Value.SelectedChoice = null;
            }
        }
    }
}
