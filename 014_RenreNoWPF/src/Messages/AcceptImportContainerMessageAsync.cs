/*
 * Request message whose async reply is a yes, no or cancel dialog result and which carries the
 * import containers to decide on. Both constructors fill the same list, and the enumerable
 * constructor keeps the caller's order.
 */
using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Common.Messages.Async;
using SiMon_Common.Packages.Models;
using System.Collections.Generic;

namespace RenreNo.WPF.Messages
{
    /// <summary>
    /// Message passed to RenreNo for being asked whether to import in context container.
    /// </summary>
    public class AcceptImportContainerMessageAsync : AsyncRequestMessage<YesNoCancelDialogResult>
    {
        public List<PackageImportContainer> ImportContainers { get; } = [];

        public AcceptImportContainerMessageAsync(PackageImportContainer importContainer)
        {
            ImportContainers.Add(importContainer);
        }

        public AcceptImportContainerMessageAsync(IEnumerable<PackageImportContainer> importContainers)
        {
            ImportContainers.AddRange(importContainers);
        }
    }
}
