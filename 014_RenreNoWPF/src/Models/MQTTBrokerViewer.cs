/*
 * Turns a stored MQTT broker configuration into an editable view model. Connection fields are
 * copied one to one. Each read and write address becomes an MQTTItem whose data configuration is
 * looked up by name in the cache. The read and write loops run the same steps and keep source
 * order. MQTTItem raises a change notification for its configuration, so views refresh when it is
 * swapped.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using SiMon_Classes;
using System.Collections.ObjectModel;


namespace RenreNo.WPF.Models
{
   public class MQTTBrokerViewer
    {
        public string IpAdresse { get; set; } = "";
        /// <summary>
        /// 1883 is the standard unencrypted MQTT port, kept until a broker's own port is copied in.
        /// </summary>
        public int Port { get; set; } = 1883;
        public string SName { get; set; } = "";
        public string Bez { get; set; } = "";
        public string Username { get; set; } = "";
        public string Pass { get; set; } = "";

        /// <summary>
        /// Null after the parameterless constructor; only ConvertMQTTBrokerIntoNewViewerInstance
        /// assigns fresh collections, so other callers must set both before adding.
        /// </summary>
        public ObservableCollection<MQTTItem> ReadAddresses { get; set; } = default!;
        public ObservableCollection<MQTTItem> WriteAddresses { get; set; } = default!;

        public MQTTBrokerViewer()
        {
        }

        public static MQTTBrokerViewer ConvertMQTTBrokerIntoNewViewerInstance(clsConfigMQTTBroker MQTTBroker, DevOpsCache cache)
        {


            MQTTBrokerViewer x = new()
            {
                IpAdresse = MQTTBroker.IPadresse,
                Port = MQTTBroker.Port,
                SName = MQTTBroker.SName,
                Bez = MQTTBroker.Bez,
                Username = MQTTBroker.Username,
                Pass = MQTTBroker.Pass,

                ReadAddresses = [],
                WriteAddresses = []

            };

            foreach (var item in MQTTBroker.ReadAddrs)
            {
                MQTTItem i = new();
                if (!cache.NewDKCacheDictionary.TryGetValue(item.DKName, out clsDataKonfig? result))
                {
                }
                i.DK = result!;
                // The name is stored beside the resolved configuration; RefSName is not set here
                // and stays empty.
                i.DkName = item.DKName;
                i.Topic = item.Topic;

                x.ReadAddresses.Add(i);
            }

            foreach (var item in MQTTBroker.WriteAddrs)
            {
                MQTTItem i = new();
                if (!cache.NewDKCacheDictionary.TryGetValue(item.DKName, out clsDataKonfig? result))
                {
                }
                i.DK = result!;
                i.DkName = item.DKName;
                i.Topic = item.Topic;

                x.WriteAddresses.Add(i);
            }

            return x;
        }



    }

    public class MQTTItem : ObservableObject
    {
        /// <summary>
        /// Only DK raises change notification; the other properties are plain auto-properties.
        /// </summary>
        public clsDataKonfig DK
        {
            get => _DK;
            set
            {
                _DK = value;
                OnPropertyChanged(nameof(DK));
            }
        }
        private clsDataKonfig _DK = default!;

        public string DkName { get; set; } = "";
        public string RefSName { get; set; } = "";
        public string Topic { get; set; } = "";

    }
}
