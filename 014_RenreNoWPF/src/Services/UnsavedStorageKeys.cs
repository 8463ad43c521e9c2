/*
 * Groups the property suffixes of unsaved-storage keys into nested static classes, one per kind of
 * object, so callers write UnsavedStorageKeys.Macro.MacroCode instead of a raw string. Each
 * constant's value is identical to its own name. Some suffixes, such as Description, Text and
 * ParamValues, appear in more than one class with the same string value, so a suffix alone cannot
 * tell object kinds apart; only the parts of the key that come before it can.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Linq;

namespace RenreNo.WPF.Services
{
    /// <summary>
    /// KEY examples:
    /// 	Macro_tester12_MacroCode
    ///     Macro_tester12_TemplateName
    /// 
    /// First part is hard-coded and returned from "GetIdentifier(Type type)" in UnsavedContentStroage
    /// Second part is implicitly hard-coded since unique
    /// Last part is the property
    /// </summary>
    public static class UnsavedStorageKeys
    {
        /// <summary>
        /// Every nested class carries this same suppression of the IDE1006 naming-style rule,
        /// scoped to that class.
        /// </summary>
        [SuppressMessage("Style", "IDE1006:Naming Styles", Justification = "Class name must match object namespace.", Scope = "class")]
        public static class Image
        {
            /// <summary>
            /// Image tracks a single unsaved field, its description.
            /// </summary>
            public const string Description = "Description";
        }

        [SuppressMessage("Style", "IDE1006:Naming Styles", Justification = "Class name must match object namespace.", Scope = "class")]
        public static class Macro
        {
            /// <summary>
            /// Macro has three slots: code, template and parameter values. ParamValues has the same
            /// string value as MacroTemplate.ParamValues.
            /// </summary>
            public const string MacroCode = "MacroCode";
            public const string Template = "Template";
            public const string ParamValues = "ParamValues";
        }

        [SuppressMessage("Style", "IDE1006:Naming Styles", Justification = "Class name must match object namespace.", Scope = "class")]
        public static class MacroTemplate
        {
            /// <summary>
            /// The value MacroTemplateCode is different from Macro.MacroCode, so the two code slots
            /// do not share a suffix.
            /// </summary>
            public const string MacroTemplateCode = "MacroTemplateCode";
            public const string ParamValues = "ParamValues";
        }

        [SuppressMessage("Style", "IDE1006:Naming Styles", Justification = "Class name must match object namespace.", Scope = "class")]
        public static class Schema
        {
            /// <summary>
            /// A schema keeps its description and its XAML text as separate slots.
            /// </summary>
            public const string Description = "Description";
            public const string XAML = "XAML";
        }

        [SuppressMessage("Style", "IDE1006:Naming Styles", Justification = "Class name must match object namespace.", Scope = "class")]
        public static class ApiKey
        {
            /// <summary>
            /// ApiKey has six slots, the second most after ConfiguredUser: the key text,
            /// description, both validity bounds, the active flag and access.
            /// </summary>
            public const string Key = "Key";
            public const string Description = "Description";
            public const string ValidFrom = "ValidFrom";
            public const string ValidTo = "ValidTo";
            public const string IsKeyActive = "IsKeyActive";
            public const string Access = "Access";
        }

        [SuppressMessage("Style", "IDE1006:Naming Styles", Justification = "Class name must match object namespace.", Scope = "class")]
        public static class ApiClass
        {
            /// <summary>
            /// ApiClass and ApiMethod each store only Text.
            /// </summary>
            public const string Text = "Text";
        }

        [SuppressMessage("Style", "IDE1006:Naming Styles", Justification = "Class name must match object namespace.", Scope = "class")]
        public static class ApiMethod
        {
            public const string Text = "Text";
        }

        [SuppressMessage("Style", "IDE1006:Naming Styles", Justification = "Class name must match object namespace.", Scope = "class")]
        public static class Formula
        {
            /// <summary>
            /// Formula shares Description with Image, Schema and ApiKey, and shares Text with
            /// ApiClass and ApiMethod.
            /// </summary>
            public const string Description = "Description";
            public const string Text = "Text";
        }

        [SuppressMessage("Style", "IDE1006:Naming Styles", Justification = "Class name must match object namespace.", Scope = "class")]
        public static class ConfiguredUser
        {
            /// <summary>
            /// ConfiguredUser has ten slots, the most of any class: credentials, startup schema,
            /// XAML tag, user type and five view settings.
            /// </summary>
            public const string Username = "Username";
            public const string Password = "Password";
            public const string StartupSchema = "StartupSchema";
            public const string XAMLTag = "XAMLTag";
            public const string UserType = "UserType";
            public const string UserView = "UserView";
            public const string RegelView = "RegelView";
            public const string XAMLView = "XAMLView";
            public const string DKView = "DKView";
            public const string CalcView = "CalcView";
        }
    }
}
