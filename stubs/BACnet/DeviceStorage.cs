// Stand-in for the BACnet package (System.IO.BACnet.Storage): only the members SiMon calls; written for
// this project, not the package's code. DeviceStorage keeps the objects and properties of a BACnet
// device in memory; ReadOverride lets the owner answer reads itself, ChangeOfValue tells of writes.
using System.Collections.Generic;
using System.Linq;

namespace System.IO.BACnet.Storage
{
    public class Property
    {
        internal List<BacnetValue> Values = new();
        public BacnetPropertyIds Id { get; internal set; }
        public BacnetApplicationTags Tag => Values.Count > 0 ? Values[0].Tag : BacnetApplicationTags.BACNET_APPLICATION_TAG_NULL;
        /// <summary>The values in text form.</summary>
        public string[] Value => Values.Select(v => v.ToString()).ToArray();
    }

    public class Object
    {
        internal readonly List<Property> PropertyList = new();
        public BacnetObjectTypes Type { get; internal set; }
        public uint Instance { get; internal set; }
        public Property[] Properties => PropertyList.ToArray();
    }

    public class DeviceStorage
    {
        public enum ErrorCodes { Good = 0, GenericError = -1, NotExist = -2, NotForMe = -3, WriteAccessDenied = -4 }

        public delegate void ReadOverrideHandler(BacnetObjectId object_id, BacnetPropertyIds property_id, uint array_index, out IList<BacnetValue> value, out ErrorCodes status, out bool handled);
        public delegate void ChangeOfValueHandler(DeviceStorage sender, BacnetObjectId object_id, BacnetPropertyIds property_id, uint array_index, IList<BacnetValue> value);

        public event ReadOverrideHandler ReadOverride;
        public event ChangeOfValueHandler ChangeOfValue;

        private readonly List<Object> _objects = new();

        public uint DeviceId { get; set; }
        public string DeviceName { get; set; }
        public Object[] Objects { get { lock (_objects) return _objects.ToArray(); } }

        public Object FindObject(BacnetObjectId objectId)
        {
            lock (_objects) return _objects.FirstOrDefault(o => o.Type == objectId.Type && o.Instance == objectId.Instance);
        }

        public Property FindProperty(BacnetObjectId objectId, BacnetPropertyIds propertyId)
        {
            var obj = FindObject(objectId);
            lock (_objects) return obj?.PropertyList.FirstOrDefault(p => p.Id == propertyId);
        }

        /// <summary>array_index 0 gives the number of values, uint.MaxValue all values, n the n-th value.</summary>
        public ErrorCodes ReadProperty(BacnetObjectId objectId, BacnetPropertyIds propertyId, uint arrayIndex, out IList<BacnetValue> value)
        {
            value = new List<BacnetValue>();
            var handler = ReadOverride;
            if (handler != null)
            {
                handler(objectId, propertyId, arrayIndex, out var overridden, out var status, out var handled);
                if (handled) { value = overridden; return status; }
            }
            var prop = FindProperty(objectId, propertyId);
            if (prop == null) return ErrorCodes.NotExist;
            lock (_objects)
            {
                if (arrayIndex == uint.MaxValue) value = prop.Values.ToList();
                else if (arrayIndex == 0) value = new List<BacnetValue> { new BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_UNSIGNED_INT, (uint)prop.Values.Count) };
                else if (arrayIndex <= prop.Values.Count) value = new List<BacnetValue> { prop.Values[(int)arrayIndex - 1] };
                else return ErrorCodes.GenericError;
            }
            return ErrorCodes.Good;
        }

        public bool ReadPropertyAll(BacnetObjectId objectId, out IList<BacnetPropertyValue> values)
        {
            values = null;
            var obj = FindObject(objectId);
            if (obj == null) return false;
            var list = new List<BacnetPropertyValue>();
            foreach (var p in obj.Properties)
                if (ReadProperty(objectId, p.Id, uint.MaxValue, out var v) == ErrorCodes.Good)
                    list.Add(new BacnetPropertyValue { property = new BacnetPropertyReference((uint)p.Id, uint.MaxValue), value = v });
            values = list;
            return true;
        }

        /// <summary>array_index 0 or uint.MaxValue writes the whole property, n the n-th value.</summary>
        public ErrorCodes WriteProperty(BacnetObjectId objectId, BacnetPropertyIds propertyId, uint arrayIndex, IList<BacnetValue> value, bool addIfNotExits = false)
        {
            lock (_objects)
            {
                var obj = _objects.FirstOrDefault(o => o.Type == objectId.Type && o.Instance == objectId.Instance);
                if (obj == null)
                {
                    if (!addIfNotExits) return ErrorCodes.NotExist;
                    _objects.Add(obj = new Object { Type = objectId.Type, Instance = objectId.Instance });
                }
                var prop = obj.PropertyList.FirstOrDefault(p => p.Id == propertyId);
                if (prop == null)
                {
                    if (!addIfNotExits) return ErrorCodes.NotExist;
                    obj.PropertyList.Add(prop = new Property { Id = propertyId });
                }
                if (arrayIndex == 0 || arrayIndex == uint.MaxValue) prop.Values = value?.ToList() ?? new List<BacnetValue>();
                else if (arrayIndex <= prop.Values.Count && value?.Count > 0) prop.Values[(int)arrayIndex - 1] = value[0];
                else return ErrorCodes.GenericError;
            }
            ChangeOfValue?.Invoke(this, objectId, propertyId, arrayIndex, value);
            return ErrorCodes.Good;
        }

        /// <summary>Only objects with a priority array are commandable; for others the answer is NotForMe.</summary>
        public ErrorCodes WriteCommandableProperty(BacnetObjectId objectId, BacnetPropertyIds propertyId, BacnetValue value, uint priority)
        {
            if (propertyId != BacnetPropertyIds.PROP_PRESENT_VALUE || FindProperty(objectId, BacnetPropertyIds.PROP_PRIORITY_ARRAY) == null)
                return ErrorCodes.NotForMe;
            if (priority < 1 || priority > 16) return ErrorCodes.GenericError;
            WriteProperty(objectId, BacnetPropertyIds.PROP_PRIORITY_ARRAY, priority, new List<BacnetValue> { value });
            return WriteProperty(objectId, propertyId, uint.MaxValue, new List<BacnetValue> { value });
        }
    }
}
