' Bundles a database connection, command and reader with per-object release flags, and a holder
' subclass that releases them through delegates given to its constructor. The holder's
' ReleaseObjects passes each current object to its matching delegate. The Boolean flags on the
' base class are not read there.
Imports System.Data.Common
Public Class clsDBCommandHolder
    Inherits clsDBCommandObjects

    Private Property ReleaseFuncConnection As DelegateReleaseDBConnection = Nothing
    Private Property ReleaseFuncCommand As DelegateReleaseDBCommand = Nothing
    Private Property ReleaseFuncReader As DelegateReleaseDBDataReader = Nothing

    Sub New(_releaseFuncConnection As DelegateReleaseDBConnection,
            _releaseFuncCommand As DelegateReleaseDBCommand,
            _releaseFuncReader As DelegateReleaseDBDataReader)

        ReleaseFuncConnection = _releaseFuncConnection
        ReleaseFuncCommand = _releaseFuncCommand
        ReleaseFuncReader = _releaseFuncReader

    End Sub

    ''' <summary>
    ''' Runs in the fixed order connection, command, reader. A Nothing delegate skips that object,
    ''' and an object that is still Nothing is passed to its delegate as it is.
    ''' </summary>
    Public Sub ReleaseObjects()
        If ReleaseFuncConnection Is Nothing Then
            ' Nicht freigeben
        Else
            ReleaseFuncConnection.Invoke(Connection)
        End If

        If ReleaseFuncCommand Is Nothing Then
            ' Nicht freigeben
        Else
            ReleaseFuncCommand.Invoke(Command)
        End If

        If ReleaseFuncReader Is Nothing Then
            ' Nicht freigeben
        Else
            ReleaseFuncReader.Invoke(Reader)
        End If
    End Sub

End Class

Public Class clsDBCommandObjects

    Property Connection As DbConnection = Nothing
    Property ReleaseConnection As Boolean = True
    Property Command As DbCommand = Nothing
    Property ReleaseCommand As Boolean = True
    Property Reader As DbDataReader = Nothing
    Property ReleaseReader As Boolean = True

End Class
