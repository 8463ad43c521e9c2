/*
 * Groups the connection records of macro items and of DataKonfig items. The constructor stores
 * both lists by reference with no null checks, so either one may be null.
 */
using System.Collections.Generic;

namespace PelroVan.WPF.MacroEditorV2.Models
{
    public class IOConnectionData
    {
        public List<MacroConnections> MacroConnections { get; }
        public List<DataKonfigConnections> DataKonfigConnections { get; }
        public IOConnectionData(List<MacroConnections> macroConnections, List<DataKonfigConnections> dataKonfigConnections)
        {
            this.MacroConnections = macroConnections;
            this.DataKonfigConnections = dataKonfigConnections;
        }
    }
}
