// Stand-in for the BACnet package (System.IO.BACnet): only the members SiMon calls; written for this
// project, not the package's code. This file: the value types and enums (numbers as in the BACnet
// standard where SiMon names them). BacnetClient.cs tells how the stand-in behaves.
using System.Collections.Generic;
using System.Linq;
using System.Net;

namespace System.IO.BACnet
{
    public enum BacnetAddressTypes { None = 0, IP = 1 }

    public enum BacnetApplicationTags
    {
        BACNET_APPLICATION_TAG_NULL = 0, BACNET_APPLICATION_TAG_BOOLEAN = 1, BACNET_APPLICATION_TAG_UNSIGNED_INT = 2,
        BACNET_APPLICATION_TAG_SIGNED_INT = 3, BACNET_APPLICATION_TAG_REAL = 4, BACNET_APPLICATION_TAG_DOUBLE = 5,
        BACNET_APPLICATION_TAG_OCTET_STRING = 6, BACNET_APPLICATION_TAG_CHARACTER_STRING = 7, BACNET_APPLICATION_TAG_BIT_STRING = 8,
        BACNET_APPLICATION_TAG_ENUMERATED = 9, BACNET_APPLICATION_TAG_DATE = 10, BACNET_APPLICATION_TAG_TIME = 11,
        BACNET_APPLICATION_TAG_OBJECT_ID = 12, BACNET_APPLICATION_TAG_TIMESTAMP = 17
    }

    public enum BacnetObjectTypes : uint
    {
        OBJECT_ANALOG_INPUT = 0, OBJECT_ANALOG_OUTPUT = 1, OBJECT_ANALOG_VALUE = 2, OBJECT_BINARY_INPUT = 3,
        OBJECT_BINARY_OUTPUT = 4, OBJECT_BINARY_VALUE = 5, OBJECT_DEVICE = 8, OBJECT_MULTI_STATE_VALUE = 19, OBJECT_INTEGER_VALUE = 45
    }

    public enum BacnetPropertyIds : uint
    {
        PROP_ACTIVE_TEXT = 4, PROP_ALL = 8, PROP_APDU_SEGMENT_TIMEOUT = 10, PROP_APDU_TIMEOUT = 11, PROP_APPLICATION_SOFTWARE_VERSION = 12,
        PROP_CHANGE_OF_STATE_COUNT = 15, PROP_COV_INCREMENT = 22, PROP_DESCRIPTION = 28, PROP_DEVICE_ADDRESS_BINDING = 30,
        PROP_ELAPSED_ACTIVE_TIME = 33, PROP_EVENT_STATE = 36, PROP_FIRMWARE_REVISION = 44, PROP_INACTIVE_TEXT = 46, PROP_LOCAL_DATE = 56,
        PROP_LOCAL_TIME = 57, PROP_LOCATION = 58, PROP_MAX_APDU_LENGTH_ACCEPTED = 62, PROP_MODEL_NAME = 70, PROP_NUMBER_OF_APDU_RETRIES = 73,
        PROP_OBJECT_IDENTIFIER = 75, PROP_OBJECT_LIST = 76, PROP_OBJECT_NAME = 77, PROP_OBJECT_TYPE = 79, PROP_OUT_OF_SERVICE = 81,
        PROP_POLARITY = 84, PROP_PRESENT_VALUE = 85, PROP_PRIORITY_ARRAY = 87, PROP_PROTOCOL_CONFORMANCE_CLASS = 95,
        PROP_PROTOCOL_OBJECT_TYPES_SUPPORTED = 96, PROP_PROTOCOL_SERVICES_SUPPORTED = 97, PROP_PROTOCOL_VERSION = 98, PROP_RELIABILITY = 103,
        PROP_SEGMENTATION_SUPPORTED = 107, PROP_STATUS_FLAGS = 111, PROP_SYSTEM_STATUS = 112, PROP_UNITS = 117, PROP_UTC_OFFSET = 119,
        PROP_VENDOR_IDENTIFIER = 120, PROP_VENDOR_NAME = 121, PROP_PROTOCOL_REVISION = 139, PROP_ACTIVE_COV_SUBSCRIPTIONS = 152,
        PROP_DATABASE_REVISION = 155, PROP_LAST_RESTORE_TIME = 157, PROP_MAX_SEGMENTS_ACCEPTED = 167, PROP_PROFILE_NAME = 168,
        PROP_TIME_OF_DEVICE_RESTART = 203
    }

    public enum BacnetUnitsId
    {
        UNITS_MILLIAMPERES = 2, UNITS_AMPERES = 3, UNITS_VOLTS = 5, UNITS_KILOWATT_HOURS = 19, UNITS_WATTS = 47, UNITS_KILOWATTS = 48,
        UNITS_MEGAWATTS = 49, UNITS_BARS = 55, UNITS_DEGREES_CELSIUS = 62, UNITS_KELVINS = 63, UNITS_NO_UNITS = 95,
        UNITS_MILLIBARS = 134, UNITS_CUBIC_METERS_PER_HOUR = 135, UNITS_LITERS_PER_HOUR = 136, UNITS_MEGAWATT_HOURS = 146
    }

    public enum BacnetConfirmedServices
    {
        SERVICE_CONFIRMED_COV_NOTIFICATION = 1, SERVICE_CONFIRMED_SUBSCRIBE_COV = 5, SERVICE_CONFIRMED_READ_PROPERTY = 12,
        SERVICE_CONFIRMED_WRITE_PROPERTY = 15
    }

    public enum BacnetServicesSupported
    {
        SERVICE_SUPPORTED_SUBSCRIBE_COV = 5, SERVICE_SUPPORTED_READ_PROPERTY = 12, SERVICE_SUPPORTED_WRITE_PROPERTY = 15,
        SERVICE_SUPPORTED_REINITIALIZE_DEVICE = 20, SERVICE_SUPPORTED_I_AM = 26, SERVICE_SUPPORTED_WHO_HAS = 33, SERVICE_SUPPORTED_WHO_IS = 34
    }

    public enum BacnetErrorClasses { ERROR_CLASS_DEVICE = 0, ERROR_CLASS_OBJECT = 1 }
    public enum BacnetErrorCodes { ERROR_CODE_OTHER = 0, ERROR_CODE_READ_ACCESS_DENIED = 27, ERROR_CODE_UNKNOWN_OBJECT = 31, ERROR_CODE_WRITE_ACCESS_DENIED = 40 }
    public enum BacnetStatusFlags { STATUS_FLAG_IN_ALARM = 1, STATUS_FLAG_FAULT = 2, STATUS_FLAG_OVERRIDDEN = 4, STATUS_FLAG_OUT_OF_SERVICE = 8 }
    public enum BacnetSegmentations { SEGMENTATION_BOTH = 0, SEGMENTATION_TRANSMIT = 1, SEGMENTATION_RECEIVE = 2, SEGMENTATION_NONE = 3 }
    public enum BacnetMaxSegments { MAX_SEG0 = 0 }
    public enum BacnetDeviceStatus { STATUS_OPERATIONAL = 0 }
    public enum BacnetReliability { RELIABILITY_NO_FAULT_DETECTED = 0 }
    public enum BacnetEventStates { EVENT_STATE_NORMAL = 0 }

    /// <summary>A BACnet/IP address: 4 bytes IP + 2 bytes port.</summary>
    public class BacnetAddress : IEquatable<BacnetAddress>
    {
        public BacnetAddressTypes type;
        public ushort net;
        public byte[] adr;

        public BacnetAddress(BacnetAddressTypes addressType, string address)
        {
            type = addressType;
            var parts = address.Split(':');
            int port = parts.Length > 1 ? int.Parse(parts[1]) : 0xBAC0;
            adr = IPAddress.Parse(parts[0]).GetAddressBytes().Concat(new[] { (byte)(port >> 8), (byte)port }).ToArray();
        }

        public bool Equals(BacnetAddress other) => other is not null && other.type == type && other.net == net && other.adr.SequenceEqual(adr);
        public override bool Equals(object obj) => Equals(obj as BacnetAddress);
        public override int GetHashCode() => adr.Aggregate((int)type, (h, b) => h * 31 + b);
        public override string ToString() => $"{adr[0]}.{adr[1]}.{adr[2]}.{adr[3]}:{adr[4] << 8 | adr[5]}";
    }

    public struct BacnetObjectId : IComparable<BacnetObjectId>
    {
        public BacnetObjectId(BacnetObjectTypes type, uint instance) { Type = type; Instance = instance; }
        public BacnetObjectTypes Type { get; set; }
        public uint Instance { get; set; }
        public int CompareTo(BacnetObjectId other) => Type != other.Type ? Type.CompareTo(other.Type) : Instance.CompareTo(other.Instance);
        public override string ToString() => $"{Type}:{Instance}";
    }

    public struct BacnetValue
    {
        public BacnetApplicationTags Tag;
        public object Value;

        public BacnetValue(BacnetApplicationTags tag, object value) { Tag = tag; Value = value; }

        /// <summary>The tag follows from the value's type.</summary>
        public BacnetValue(object value)
        {
            Value = value;
            Tag = value switch
            {
                null => BacnetApplicationTags.BACNET_APPLICATION_TAG_NULL,
                bool => BacnetApplicationTags.BACNET_APPLICATION_TAG_BOOLEAN,
                uint or ushort or byte or ulong => BacnetApplicationTags.BACNET_APPLICATION_TAG_UNSIGNED_INT,
                int or short or sbyte or long => BacnetApplicationTags.BACNET_APPLICATION_TAG_SIGNED_INT,
                float => BacnetApplicationTags.BACNET_APPLICATION_TAG_REAL,
                double => BacnetApplicationTags.BACNET_APPLICATION_TAG_DOUBLE,
                byte[] => BacnetApplicationTags.BACNET_APPLICATION_TAG_OCTET_STRING,
                BacnetBitString => BacnetApplicationTags.BACNET_APPLICATION_TAG_BIT_STRING,
                BacnetObjectId => BacnetApplicationTags.BACNET_APPLICATION_TAG_OBJECT_ID,
                Enum => BacnetApplicationTags.BACNET_APPLICATION_TAG_ENUMERATED,
                DateTime => BacnetApplicationTags.BACNET_APPLICATION_TAG_DATE,
                _ => BacnetApplicationTags.BACNET_APPLICATION_TAG_CHARACTER_STRING
            };
        }

        public override string ToString() => Value?.ToString() ?? "";
    }

    /// <summary>Bits numbered from 0; ToString lists them from bit 0 on as '0'/'1'.</summary>
    public class BacnetBitString
    {
        private readonly List<bool> _bits = new();

        public void SetBit(byte bitNumber, bool v)
        {
            while (_bits.Count <= bitNumber) _bits.Add(false);
            _bits[bitNumber] = v;
        }

        public uint ConvertToInt()
        {
            uint result = 0;
            for (int i = 0; i < Math.Min(32, _bits.Count); i++) if (_bits[i]) result |= 1u << i;
            return result;
        }

        public override string ToString() => string.Concat(_bits.Select(b => b ? '1' : '0'));
    }

    public struct BacnetPropertyReference
    {
        public uint propertyIdentifier;
        public uint propertyArrayIndex;
        public BacnetPropertyReference(uint id, uint arrayIndex) { propertyIdentifier = id; propertyArrayIndex = arrayIndex; }
        public override string ToString() => $"{(BacnetPropertyIds)propertyIdentifier}";
    }

    public struct BacnetPropertyValue
    {
        public BacnetPropertyReference property;
        public IList<BacnetValue> value;
        public byte priority;
        public override string ToString() => $"{property}={string.Join(",", value ?? new List<BacnetValue>())}";
    }

    public struct BacnetDeviceObjectPropertyReference
    {
        public BacnetObjectId objectIdentifier;
    }

    public struct BacnetCOVSubscription
    {
        public BacnetAddress Recipient;
        public uint subscriptionProcessIdentifier;
        public BacnetObjectId monitoredObjectIdentifier;
        public BacnetPropertyReference monitoredProperty;
        public bool IssueConfirmedNotifications;
        public uint TimeRemaining;
        public float COVIncrement;
    }

    /// <summary>
    /// This class has no members here, while the library's class carries the fields of an event
    /// notification. It only fills the OnEventNotify signature, whose add and remove do nothing in
    /// this stub.
    /// </summary>
    public class BacnetEventNotificationData { }

    /// <summary>Segment buffer of a response; the stand-in never segments.</summary>
    public class Segmentation { }
}

namespace System.IO.BACnet.Serialize
{
    public class EncodeBuffer
    {
        internal readonly List<byte> Bytes = new();
        public byte[] ToArray() => Bytes.ToArray();
    }

    /// <summary>BACnet encoding (ASHRAE 135 clause 20) of what SiMon encodes.</summary>
    public static class ASN1
    {
        private static void Tag(EncodeBuffer b, byte number, bool context, int length)
        {
            byte first = (byte)(number << 4 | (context ? 8 : 0));
            if (length <= 4) { b.Bytes.Add((byte)(first | length)); return; }
            b.Bytes.Add((byte)(first | 5));
            if (length <= 253) b.Bytes.Add((byte)length);
            else { b.Bytes.Add(254); b.Bytes.Add((byte)(length >> 8)); b.Bytes.Add((byte)length); }
        }

        private static byte[] Unsigned(uint v) =>
            v < 0x100 ? new[] { (byte)v } : v < 0x10000 ? new[] { (byte)(v >> 8), (byte)v }
            : v < 0x1000000 ? new[] { (byte)(v >> 16), (byte)(v >> 8), (byte)v } : new[] { (byte)(v >> 24), (byte)(v >> 16), (byte)(v >> 8), (byte)v };

        private static void Context(EncodeBuffer b, byte number, byte[] value) { Tag(b, number, true, value.Length); b.Bytes.AddRange(value); }
        private static void Open(EncodeBuffer b, byte number) => b.Bytes.Add((byte)(number << 4 | 0x0E));
        private static void Close(EncodeBuffer b, byte number) => b.Bytes.Add((byte)(number << 4 | 0x0F));

        public static void encode_cov_subscription(EncodeBuffer buffer, BacnetCOVSubscription value)
        {
            Open(buffer, 0);                                 // recipient (BACnetRecipientProcess)
            Open(buffer, 0);                                 //   recipient (BACnetRecipient)
            Open(buffer, 1);                                 //     address
            var net = Unsigned(value.Recipient?.net ?? 0);
            Tag(buffer, 2, false, net.Length); buffer.Bytes.AddRange(net);
            var mac = value.Recipient?.adr ?? Array.Empty<byte>();
            Tag(buffer, 6, false, mac.Length); buffer.Bytes.AddRange(mac);
            Close(buffer, 1);
            Close(buffer, 0);
            Context(buffer, 1, Unsigned(value.subscriptionProcessIdentifier));
            Close(buffer, 0);
            Open(buffer, 1);                                 // monitoredPropertyReference
            uint oid = (uint)value.monitoredObjectIdentifier.Type << 22 | value.monitoredObjectIdentifier.Instance & 0x3FFFFF;
            Context(buffer, 0, new[] { (byte)(oid >> 24), (byte)(oid >> 16), (byte)(oid >> 8), (byte)oid });
            Context(buffer, 1, Unsigned(value.monitoredProperty.propertyIdentifier));
            if (value.monitoredProperty.propertyArrayIndex != uint.MaxValue) Context(buffer, 2, Unsigned(value.monitoredProperty.propertyArrayIndex));
            Close(buffer, 1);
            Context(buffer, 2, new[] { (byte)(value.IssueConfirmedNotifications ? 1 : 0) });
            Context(buffer, 3, Unsigned(value.TimeRemaining));
            if (value.COVIncrement > 0)
            {
                var real = BitConverter.GetBytes(value.COVIncrement);
                if (BitConverter.IsLittleEndian) Array.Reverse(real);
                Context(buffer, 4, real);
            }
        }
    }
}
