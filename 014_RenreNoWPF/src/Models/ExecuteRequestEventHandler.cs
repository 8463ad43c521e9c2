/*
 * Asynchronous handler for host module request execution requests; returns an awaitable Task.
 */
using System.Threading.Tasks;

namespace RenreNo.WPF.Models
{
    public delegate Task ExecuteRequestEventHandler(object sender, HostModuleRequestExecutionRequestedEventArgs e);
}
