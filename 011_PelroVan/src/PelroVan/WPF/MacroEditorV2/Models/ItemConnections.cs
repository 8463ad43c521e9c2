/*
 * Records one data item together with the connections that touch its inputs and its outputs.
 * MacroConnections and DataKonfigConnections each add a typed reference to that same item, for
 * macro items and DataKonfig items.
 */
using System.Collections.Generic;

namespace PelroVan.WPF.MacroEditorV2.Models
{
    public class ItemConnections
    {
        /// <summary>
        /// Lists are stored by reference, with no null checks.
        /// </summary>
        public ItemConnections(
            DataItemBase dataItem,
            List<ConnectionItemData> connectionsUsingItemInputs,
            List<ConnectionItemData> connectionsUsingItemOutputs)
        {
            this.DataItem = dataItem;
            this.ConnectionsUsingItemInputs = connectionsUsingItemInputs;
            this.ConnectionsUsingItemOutputs = connectionsUsingItemOutputs;
        }

        public DataItemBase DataItem { get; }
        public List<ConnectionItemData> ConnectionsUsingItemInputs { get; }
        public List<ConnectionItemData> ConnectionsUsingItemOutputs { get; }
    }

    public class MacroConnections : ItemConnections
    {
        public MacroItemData MacroItem { get; }

        /// <summary>
        /// The second argument becomes ConnectionsUsingItemInputs and the third becomes
        /// ConnectionsUsingItemOutputs. MacroItem and DataItem refer to the same object.
        /// </summary>
        public MacroConnections(
            MacroItemData dataItem,
            List<ConnectionItemData> inputsConnectedToItemOutputs,
            List<ConnectionItemData> outputsConnectedToItemInputs) : base(dataItem, inputsConnectedToItemOutputs, outputsConnectedToItemInputs)
        {
            this.MacroItem = dataItem;
        }
    }

    public class DataKonfigConnections : ItemConnections
    {
        public DataKonfigItemData DataKonfigItem { get; }

        /// <summary>
        /// Arguments map the same way as in MacroConnections. DataKonfigItem is the same object as
        /// DataItem.
        /// </summary>
        public DataKonfigConnections(
            DataKonfigItemData dataItem,
            List<ConnectionItemData> inputsConnectedToItemOutputs,
            List<ConnectionItemData> outputsConnectedToItemInputs) : base(dataItem, inputsConnectedToItemOutputs, outputsConnectedToItemInputs)
        {
            this.DataKonfigItem = dataItem;
        }
    }
}
