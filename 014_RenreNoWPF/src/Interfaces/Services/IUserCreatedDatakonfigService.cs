/*
 * Exposes user-created DataKonfigs as an observable collection and, as an IRecipient, receives
 * AddNewUserCreatedDataKonfigMessage through the messenger. Initialise takes a force flag, and
 * membership can be tested by name or by instance.
 */
using CommunityToolkit.Mvvm.Messaging;
using SiMon_Classes;
using RenreNo.WPF.Messages;
using RenreNo.WPF.Services;
using System.Collections.ObjectModel;
using System.Threading.Tasks;

namespace RenreNo.WPF.Interfaces.Services
{
    public interface IUserCreatedDatakonfigService : IRecipient<AddNewUserCreatedDataKonfigMessage>
    {
        ObservableCollection<clsDataKonfig> UserCreatedDataKonfigs { get; }

        Task Initialise(bool forceInitialise = false);

        Task AddNewDataKonfig(clsDataKonfig dk);

        Task UpdateStorageDatakonfig();

        bool IsUserCreatedDatakonfig(string sName);
        bool IsUserCreatedDatakonfig(clsDataKonfig dk);
    }
}
