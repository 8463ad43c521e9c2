/*
 * Turns a ModBus master configuration into observable view models: one master item holding
 * collections of read and write address items. The static factory copies the master's connection,
 * timing and format settings, then walks the read and write address lists and resolves each
 * address's DK name through the cache dictionary. Addresses whose name is not found are traced and
 * dropped, so the collections can hold fewer entries than the configuration. The properties use
 * the toolkit's source-generated change notification so views can bind to them.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using SiMon_Classes;
using RenreNo.WPF.Models;
using System.Collections.ObjectModel;
using System.Diagnostics.CodeAnalysis;

namespace RenreNo.WPF.Models
{
    public partial class ModBusMasterItem : ObservableObject
    {
        /// <summary>
        /// The cache's dictionary must already be filled, and matching follows that dictionary's
        /// own key comparison.
        /// </summary>
        public static ModBusMasterItem ConvertModBusMasterIntoNewViewerInstance(clsConfigNModBusMaster modBusMaster, DevOpsCache cache)
        {
            // The configuration field IPadresse maps to IpAdresse and SlaveId maps to SlaveID.
            var modBusMasterInstance = new ModBusMasterItem
            {
                IpAdresse = modBusMaster.IPadresse,
                Port = modBusMaster.Port,
                Aktiv = modBusMaster.Aktiv,
                SName = modBusMaster.SName,
                Bez = modBusMaster.Bez,
                Interval = modBusMaster.Interval,
                RegDataFormat = modBusMaster.RegDataFormat,
                CrossRegDataFormat = modBusMaster.CrossRegDataFormat,
                SlaveID = modBusMaster.SlaveId

            };

            // Items are appended in configuration order.
            foreach (var readAddress in modBusMaster.ReadAddrs)
            {
                var item = new ModBusMasterAddressItem();
                var dkName = readAddress.DKNames;
                // Example: read addresses named A, B and C with only A and C in the cache give two
                // items; B is only written to the trace.
                if(!cache.NewDKCacheDictionary.TryGetValue(dkName, out var dk))
                {
                    System.Diagnostics.Trace.TraceInformation($"Did not find dk with sname '{dkName}' for modbus read address");
                    continue;
                }
                // DK holds the cached object, while DkName keeps the name taken from the address.
                item.DK = dk;
                item.DkName = readAddress.DKNames;
                item.RefSName = readAddress.RefSName;
                item.FunctionType = readAddress.FuncType;
                item.DataType = readAddress.DataType;
                item.StartAddress = readAddress.StartAddress;
                item.RegDataFormat = readAddress.RegDataFormat;
                item.CrossRegDataFormat = readAddress.CrossRegDataFormat;
                item.SlaveID = readAddress.SlaveId;
                item.Faktor = readAddress.Faktor;
                item.CyclesInterval = readAddress.Cyclesinterval;
                modBusMasterInstance.ReadAddresses.Add(item);
            }

            // Mirrors the read loop, filling WriteAddresses instead.
            foreach (var writeAddress in modBusMaster.WriteAddrs)
            {
                var item = new ModBusMasterAddressItem();
                var dkName = writeAddress.DKNames;
                if (!cache.NewDKCacheDictionary.TryGetValue(dkName, out var dk))
                {
                    System.Diagnostics.Trace.TraceInformation($"Did not find dk with sname '{dkName}' for modbus write address");
                    continue;
                }
                item.DK = dk;
                item.DkName = writeAddress.DKNames;
                item.RefSName = writeAddress.RefSName;
                item.FunctionType = writeAddress.FuncType;
                item.DataType = writeAddress.DataType;
                item.StartAddress = writeAddress.StartAddress;
                item.RegDataFormat = writeAddress.RegDataFormat;
                item.CrossRegDataFormat = writeAddress.CrossRegDataFormat;
                item.SlaveID = writeAddress.SlaveId;
                item.Faktor = writeAddress.Faktor;
                item.CyclesInterval = writeAddress.Cyclesinterval;
                modBusMasterInstance.WriteAddresses.Add(item);
            }

            return modBusMasterInstance;
        }

        /// <summary>
        /// The toolkit's generator supplies the partial property bodies, raising change
        /// notifications when a value changes.
        /// </summary>
        [ObservableProperty]
        public partial string IpAdresse { get; set; } = string.Empty;

        [ObservableProperty]
        public partial int Port { get; set; }

        [ObservableProperty]
        public partial int Aktiv { get; set; }

        [ObservableProperty]
        public partial string SName { get; set; } = string.Empty;

        [ObservableProperty]
        public partial string Bez { get; set; } = string.Empty;


        [ObservableProperty]
        public partial int Interval { get; set; }

        /// <summary>
        /// BigEndian is only the default for instances built directly, since the factory overwrites
        /// it with the configured value.
        /// </summary>
        [ObservableProperty]
        public partial ModbusDataFormat RegDataFormat { get; set; } = ModbusDataFormat.BigEndian;

        [ObservableProperty]
        public partial ModbusDataFormat CrossRegDataFormat { get; set; } = ModbusDataFormat.BigEndian;

        [ObservableProperty]
        public partial int SlaveID { get; set; }



        /// <summary>
        /// Get-only and created once, so bindings keep the same collection instance while the
        /// factory appends to it.
        /// </summary>
        public ObservableCollection<ModBusMasterAddressItem> ReadAddresses { get; } = new();
        public ObservableCollection<ModBusMasterAddressItem> WriteAddresses { get; } = new();
    }

    public partial class ModBusMasterAddressItem : ObservableObject
    {
        /// <summary>
        /// Null for items built outside the factory; the factory sets it only for names found in
        /// the cache.
        /// </summary>
        [ObservableProperty]
        public partial clsDataKonfig? DK { get; set; }

        [ObservableProperty]
        public partial string DkName { get; set; } = string.Empty;

        [ObservableProperty]
        public partial string RefSName { get; set; } = string.Empty;

        [ObservableProperty]
        public partial ModbusFunctionType FunctionType { get; set; }

        [ObservableProperty]
        public partial ModbusDataType DataType { get; set; }

        [ObservableProperty]
        public partial int SlaveID { get; set; }

        [ObservableProperty]
        public partial int StartAddress { get; set; }


        /// <summary>
        /// Each address carries its own format, copied from the address rather than inherited from
        /// the master.
        /// </summary>
        [ObservableProperty]
        public partial ModbusDataFormat RegDataFormat { get; set; } = ModbusDataFormat.BigEndian;

        [ObservableProperty]
        public partial ModbusDataFormat CrossRegDataFormat { get; set; } = ModbusDataFormat.BigEndian;

        /// <summary>
        /// Copied unchanged from the configuration; no scaling is applied here.
        /// </summary>
        [ObservableProperty]
        public partial double Faktor { get; set; }

        [ObservableProperty]
        public partial int CyclesInterval { get; set; }
    }
}
