/*
 * Asynchronous handler for host module command execution requests; returns an awaitable Task.
 */
using System.Threading.Tasks;

namespace RenreNo.WPF.Models
{
    public delegate Task ExecuteCommandEventHandler(object sender, HostModuleCommandExecutionRequestedEventArgs e);
}
