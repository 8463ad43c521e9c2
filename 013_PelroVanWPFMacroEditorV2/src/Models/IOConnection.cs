/*
 * Models a link between one input and one output IO element, with a generated ID and path
 * geometry. CreateConnection is the only way to build one. It reports null or same-type endpoints
 * as OneOf error values instead of throwing, and it puts the Input-type element in Input. Equality
 * and hashing use only the two endpoints and ignore the ID and the path data.
 */
using System;
using OneOf;
using PelroVan.WPF.MacroEditorV2.Controls.IO;
using PelroVan.WPF.MacroEditorV2.Interfaces;
using SiMon_Classes;

namespace PelroVan.WPF.MacroEditorV2.Models;
public class IOConnection : IEditorItem, IEquatable<IOConnection>
{
    public IOElement Input { get; }
    public IOElement Output { get; }

    public string ID { get; set; }

    /// <summary>
    /// Extra path details
    /// </summary>
    public ExtendedEditorPathProperties ExtendedConnectionData { get; }

    private IOConnection(IOElement input, IOElement output, ExtendedEditorPathProperties extendedData = null)
    {
        // Each connection gets a new GUID, so two connections that compare equal still have
        // different IDs.
        ID = Guid.NewGuid().ToString();
        Input = input;
        Output = output;

        // Defaults to empty path data, so ExtendedConnectionData is never null.
        extendedData ??= new ExtendedEditorPathProperties();
        ExtendedConnectionData = extendedData;
    }

    public static OneOf<IOConnection, NullArgumentError, SameTypeError> CreateConnection(IOElement io1, IOElement io2, ExtendedEditorPathProperties extendedData = null)
    {
        if (io1 is null)
            return new NullArgumentError(nameof(io1));
        if (io2 is null)
            return new NullArgumentError(nameof(io2));

        var type1 = io1.IOElementType;
        var type2 = io2.IOElementType;

        // Two inputs or two outputs cannot be linked, for example Output to Output returns
        // SameTypeError.Default.
        if (type1 == type2)
            return SameTypeError.Default;


        IOElement actualInput;
        IOElement actualOutput;

        // Argument order does not matter: CreateConnection(output, input) gives the same Input and
        // Output as CreateConnection(input, output).
        if (type1 == IOElementType.Input)
        {
            actualInput = io1;
            actualOutput = io2;
        }
        else
        {
            actualInput = io2;
            actualOutput = io1;
        }
        return new IOConnection(actualInput, actualOutput, extendedData);

    }

    public bool Equals(IOConnection other)
    {
        // Input and Output are never null after creation, so a null other compares null with a
        // real element and the method returns false.
        return Equals(other?.Input, Input) && Equals(other?.Output, Output);
    }

    public override bool Equals(object obj)
    {
        if (obj is not IOConnection other)
            return false;
        
        return Equals(other);
    }

    public override int GetHashCode()
    {
        return HashCode.Combine(Input, Output);
    }
}
