// Stand-in for the OPCFoundation.NetStandard.Opc.Ua package (namespace Opc.Ua): only the members SiMon
// calls; written for this project, not the package's code. See Opc.Ua.Client.cs for how it behaves.
using System;
using System.Collections.Generic;

namespace Opc.Ua
{
    public enum ApplicationType { Server = 0, Client = 1, ClientAndServer = 2, DiscoveryServer = 3 }

    public class ClientConfiguration { }

    public class ApplicationConfiguration
    {
        public string ApplicationName { get; set; }
        public ApplicationType ApplicationType { get; set; }
        public CertificateValidator CertificateValidator { get; set; }
        public ClientConfiguration ClientConfiguration { get; set; }
    }

    /// <summary>The stand-in uses no certificates, so the event is never raised.</summary>
    public class CertificateValidator
    {
        public event CertificateValidationEventHandler CertificateValidation { add { } remove { } }
    }

    public delegate void CertificateValidationEventHandler(CertificateValidator sender, CertificateValidationEventArgs e);

    public class CertificateValidationEventArgs : EventArgs
    {
        public ServiceResult Error { get; internal set; }
        public bool Accept { get; set; }
    }

    public class ServiceResult
    {
        public uint StatusCode { get; internal set; }
    }

    /// <summary>Status codes of the OPC UA specification that SiMon names.</summary>
    public static class StatusCodes
    {
        public const uint Good = 0;
        public const uint BadCertificateUntrusted = 0x801A0000;
    }

    /// <summary>Attribute ids of the OPC UA specification that SiMon names.</summary>
    public static class Attributes
    {
        public const uint Value = 13;
    }

    /// <summary>A node id kept as its text form, e.g. "ns=2;s=Temp".</summary>
    public sealed class NodeId : IEquatable<NodeId>
    {
        public NodeId(string text) { Text = text; }
        internal string Text { get; }
        public static implicit operator NodeId(string text) => text == null ? null : new NodeId(text);
        /// <summary>
        /// Equality compares the text as written, so "i=85" and "ns=0;i=85" are different nodes
        /// here, though the real NodeId parses both to the same id.
        /// </summary>
        public bool Equals(NodeId other) => other is not null && other.Text == Text;
        public override bool Equals(object obj) => Equals(obj as NodeId);
        public override int GetHashCode() => Text?.GetHashCode() ?? 0;
        public static bool operator ==(NodeId a, NodeId b) => a is null ? b is null : a.Equals(b);
        public static bool operator !=(NodeId a, NodeId b) => !(a == b);
        public override string ToString() => Text;
    }

    public class DataValue
    {
        public object Value { get; set; }
        public DateTime SourceTimestamp { get; set; } = DateTime.UtcNow;
    }

    public class WriteValue
    {
        public NodeId NodeId { get; set; }
        public uint AttributeId { get; set; }
        public DataValue Value { get; set; }
    }

    public class WriteValueCollection : List<WriteValue> { }
    public class StatusCodeCollection : List<uint> { }
    public class DiagnosticInfoCollection : List<object> { }
    public class RequestHeader { }

    public class EndpointDescription
    {
        public string EndpointUrl { get; internal set; }
    }

    public class EndpointConfiguration
    {
        public static EndpointConfiguration Create(ApplicationConfiguration applicationConfiguration) => new EndpointConfiguration();
    }

    public class ConfiguredEndpoint
    {
        public ConfiguredEndpoint(object collection, EndpointDescription description, EndpointConfiguration configuration)
        {
            Description = description;
            Configuration = configuration;
        }
        public EndpointDescription Description { get; }
        public EndpointConfiguration Configuration { get; }
    }

    public class AnonymousIdentityToken { }

    public class UserIdentity
    {
        public UserIdentity(AnonymousIdentityToken token) { }
    }
}
