''' <summary>
''' Used do declare a class as holder of <see cref="IniOutputAttribute"/>.
''' </summary>
''' <remarks>Used for Ini-Output</remarks>
Public Class IniOutputDataHolderAttribute
    Inherits Attribute

End Class
