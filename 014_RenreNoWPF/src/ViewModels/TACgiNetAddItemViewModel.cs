/*
 * Backs the dialog that collects the fields for a new CMI CGI net entry. On save it checks that
 * the trimmed IP has IPv4 shape, then builds a clsConfigCMICGINET and raises InputAccepted with
 * it. Cancel raises InputCancelled, and the host reacts to whichever event fires.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Text.RegularExpressions;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using SiMon_Classes;
using SiMon_Common.Interfaces;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Models;

namespace RenreNo.WPF.ViewModels
{
    /// <summary>
    /// Dialog view model to add a cmi cgi net item
    /// </summary>
    public partial class TACgiNetAddItemViewModel : DevOpsViewModelCacheBase, IDialogViewModel<clsConfigCMICGINET>
    {
        /// <summary>
        /// Fires when input is accepted
        /// </summary>
        public event EventHandler<clsConfigCMICGINET>? InputAccepted;

        /// <summary>
        /// Fires when input is cancelled
        /// </summary>
        public event EventHandler? InputCancelled;

        /// <summary>
        /// The default is an incomplete prefix that fails the IPv4 check, so the user has to
        /// complete it before saving.
        /// </summary>
        [ObservableProperty]
        private string _IP = "192.168...";

        [ObservableProperty]
        private string _Bez = string.Empty;

        [ObservableProperty]
        private string _Cgi = "xnet_simon.cgi";

        /// <summary>
        /// Defaults to 60 and is copied as entered, with no range check.
        /// </summary>
        [ObservableProperty]
        private int _Interval = 60;

        [ObservableProperty]
        private string _Username = string.Empty;

        [ObservableProperty]
        private string _Pass = string.Empty;

        public TACgiNetAddItemViewModel(DevOpsCache cache, IMessageService messageService, ILogger logger) : base(cache, messageService, logger)
        {
        }

        [RelayCommand]
        private void Save()
        {
            // The trimmed IP is used both for the check and for the stored object; the other
            // fields are stored as entered.
            string ip = IP.Trim();

            if (string.IsNullOrWhiteSpace(ip) || !CheckValidIP(ip))
            {
                // Neither event fires on invalid input, so the host sees no result and the user
                // can correct the value.
                _ = _MessageService.SendToastMessage("IP needs to be set and valid");
                return;
            }
            

            clsConfigCMICGINET obj = new()
            {
                ip = ip,
                bez = Bez,
                cgi = Cgi,
                interval = Interval,
                username = Username,
                pass = Pass
            };

            InputAccepted?.Invoke(this, obj);
        }

        [RelayCommand]
        private void Cancel()
        {
            InputCancelled?.Invoke(this, EventArgs.Empty);
        }

        [GeneratedRegex(@"^(?:[0-9]{1,3}\.){3}[0-9]{1,3}$")]
        private static partial Regex IPv4Regex();

        private static bool CheckValidIP(string ip)
        {
            if (string.IsNullOrWhiteSpace(ip))
                return false;

            return IPv4Regex().IsMatch(ip);
        }
    }
}
