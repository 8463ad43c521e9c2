''' <summary>
''' Used, to declare a property as an output of an ojbect.
''' </summary>
''' <remarks>Used for Ini-Output</remarks>
Friend Class IniOutputAttribute
    Inherits Attribute

    ''' <summary>
    ''' Pass True only for values stored encrypted. IniJSONParser decrypts those fields when
    ''' decryption is requested.
    ''' </summary>
    Public Sub New(Optional couldBeDecrypted As Boolean = False)
        _CouldBeDecrypted = couldBeDecrypted
    End Sub

    ''' <summary>
    ''' Is the value of the property encrypted and need to be decrypted
    ''' </summary>
    Public ReadOnly Property CouldBeDecrypted As Boolean
End Class
