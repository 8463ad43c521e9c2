using System;
using System.Reflection;
using System.Reflection.Metadata;
using Microsoft.CodeAnalysis;

namespace SiMon_Unsafe
{
    /// <summary>Roslyn metadata reference for an assembly loaded in this process, read from its metadata in memory.</summary>
    public static class RawAssemblyDataProvider
    {
        public static unsafe MetadataReference LoadMetaDataReferenceFromMemory(Assembly assembly)
        {
            if (!assembly.TryGetRawMetadata(out byte* blob, out int length))
                throw new ArgumentException($"No metadata in memory for {assembly.FullName}");
            return AssemblyMetadata.Create(ModuleMetadata.CreateFromMetadata((IntPtr)blob, length)).GetReference();
        }
    }
}
