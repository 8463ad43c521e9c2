/*
 * Asynchronous handler for host service interaction execution requests; returns an awaitable Task.
 */
using System.Threading.Tasks;

namespace RenreNo.WPF.Models
{
    public delegate Task ExecuteInteractionEventHandler(object sender, HostServiceInteractionExecutionRequestedEventArgs e);
}
