/*
 * Serializable, observable snapshot of one input/output element and its parent item. The
 * IIOElement constructor copies the element's identity, naming, type, flags, fixed value and
 * position, and takes the parent's ID and description. The parameterless constructor leaves every
 * field at its default. Opt-in serialization writes only the generated JsonProperty properties, so
 * ParentDescription and Parent never reach the JSON and are empty after loading.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using Newtonsoft.Json;
using SiMon_Classes;
using PelroVan.WPF.MacroEditorV2.Interfaces;
using System;
using System.Diagnostics;

namespace PelroVan.WPF.MacroEditorV2.Models
{
    [DebuggerDisplay("Name: {IOName}, Type: {IOElementType.ToString()}, Parent: {ParentDescription}")]
    [JsonObject(MemberSerialization.OptIn)]
    public partial class IOItemData : DataItemBase
    {
        /// <summary>
        /// This property is only available, when an instance is created from an actual item
        /// </summary>
        [JsonIgnore]
        public string ParentDescription { get; }
        /// <summary>
        /// [property: JsonProperty] puts the attribute on the generated public property instead of
        /// the field, so the value is serialized under the property's name.
        /// </summary>
        [ObservableProperty]
        [property: JsonProperty]
        private string _ParentID;
        [ObservableProperty]
        [property: JsonProperty]
        private string _IOName;
        [ObservableProperty]
        [property: JsonProperty]
        private string _Header;
        [ObservableProperty]
        [property: JsonProperty]
        private IOElementType _IOElementType;
        [ObservableProperty]
        [property: JsonProperty]
        private clsDataKonfig.DataKonfigTyp _IODKType;
        [ObservableProperty]
        [property: JsonProperty]
        private MetaValueInputType _MetaValueInputType;
        [ObservableProperty]
        [property: JsonProperty]
        private bool _IsRequired;
        [ObservableProperty]
        [property: JsonProperty]
        private bool _IsPlaceholder;
        [ObservableProperty]
        [property: JsonProperty]
        private bool _IsHidden;
        [ObservableProperty]
        [property: JsonProperty]
        private string _FixValue;
        [ObservableProperty]
        [property: JsonProperty]
        private int _Position;

        /// <summary>
        /// Neither constructor sets Parent, so it stays null until something assigns it.
        /// </summary>
        [JsonIgnore]
        public DataItemBase Parent { get; set; }
        public IOItemData()
        {

        }

        public IOItemData(IIOElement item)
        {
            if (item == null)
                throw new ArgumentNullException(nameof(item));

            var itemParent = item.GetParent();

            // An element without a parent is rejected, because ParentID and ParentDescription are
            // both taken from the parent.
            if (itemParent == null)
                throw new ArgumentException("itemParent was null");

            ID = item.ID;
            ParentID = itemParent.ID;
            IOName = item.IOName;
            Header = item.GetDisplayName();
            IODKType = item.IODKType;
            IOElementType = item.GetIOElementType();
            ParentDescription = itemParent.ItemDescription;
            IsRequired = item.IsRequired;
            IsPlaceholder = item.IsPlaceholder;
            IsHidden = item.IsHidden;
            MetaValueInputType = item.MetaValueInputType;
            FixValue = item.FixedValue;
            Position = item.Position;
        }

        protected override string GetDescription()
        {
            // A deserialized instance has no ParentDescription, so it reads like "IO (<type>),
            // name: A, belongs to parent <no description>".
            var parentDescription = string.IsNullOrWhiteSpace(this.ParentDescription) ? "<no description>" : this.ParentDescription;

            return $"IO ({this.IOElementType}), name: {this.IOName}, belongs to parent {parentDescription}";
        }
    }
}
