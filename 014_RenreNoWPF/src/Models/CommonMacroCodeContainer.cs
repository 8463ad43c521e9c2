/*
 * Holds editable macro code for either the whole code base or one installed package, with
 * observable flags for selection and unsaved edits. The constructor fixes the kind, the package
 * and the label once, so only Code and the two flags change afterwards.
 */
using System;

using CommunityToolkit.Mvvm.ComponentModel;

using RenreNo.WPF.Enums;
using SiMon_Classes;
using SiMon_Common.Models;

namespace RenreNo.WPF.Models
{
    /// <summary>
    /// Container class to store common code used for macros, either the full code or the code of an installed package.
    /// </summary>
    public partial class CommonMacroCodeContainer : ObservableObject, ISavable
    {
        public CommonMacroCodeContainer(CommonMacroCodeType type, InstalledPackage package = null)
        {
            // Package code needs a package to take its name from, while the full-code kind ignores
            // any package passed in.
            if (type == CommonMacroCodeType.PackageCode && package == null)
            {
                throw new ArgumentNullException(nameof(package));
            }

            CommonMacroCodeType = type;
            switch (type)
            {
                case CommonMacroCodeType.AllCode:
                    PackageName = "Full code";
                    break;
                case CommonMacroCodeType.PackageCode:
                    Package = package;
                    // A package without a name is labelled with a question mark.
                    PackageName = package.PackageName ?? "?";
                    break;
                default:
                    break;
            }
        }

        [ObservableProperty]
        private string _Code = "";

        [ObservableProperty]
        private bool _IsCurrentlySelected;

        [ObservableProperty]
        private bool _HasUnsavedChanges;

        public CommonMacroCodeType CommonMacroCodeType { get; }
        public InstalledPackage? Package { get; }
        public string PackageName { get; }
    }
}
