Imports System.Collections.ObjectModel

Public Module modHostCrypt

#Region "Private constants and fields"

#Region "Fields"

    ''' <summary>
    ''' Enthält alle Schlüssel des xnsystem-Eintrages, welche verschlüsselt werden sollen, ohne den Schlüssel BEZ, INI oder KEY.
    ''' </summary>
    Public ReadOnly XNSystemToCrypt As New List(Of String) From {
        "email_pass",
        "sms_pwd",
        "macrocode"}

    ''' <summary>
    ''' Enthält alle Schlüssel des xnsystem-Eintrages, welche vom Host entschlüsselt werden müssen bevor sie an den Client gesendet werden, ohne den Schlüssel BEZ, INI oder KEY.
    ''' </summary>
    Public ReadOnly XNSystemToDecryptBeforeSendToClient As New List(Of String) From {
        "macrocode"}

#End Region

#End Region

#Region "Encrypt/Decrypt XNSystem values"

    ''' <summary>
    ''' Encrypt spezielle Werte eines xnsystem-Eintrages.
    ''' </summary>
    Public Sub CryptSpecifiedXNSystemValues(ByRef input As ObservableCollection(Of clsXNSystem),
                                            initInfo As clsIniOutput)

        ' Per-item crypt errors are caught inside EncryptXNSystemValue. This outer catch
        ' handles failures such as a Nothing collection or item, and it stops the loop for the
        ' remaining items.
        Try

            For Each item In input

                EncryptXNSystemValue(item, initInfo)

            Next

        Catch ex As Exception

            LogError(ex, True)

        End Try

    End Sub

    ''' <summary>
    ''' Decrypt spezielle Werte eines xnsystem-Eintrages.
    ''' </summary>
    Public Sub DecryptSpecifiedXNSystemValues(ByRef input As ObservableCollection(Of clsXNSystem),
                                            initInfo As clsIniOutput)

        ' Same structure as encryption: an outer failure skips every item after the failing
        ' one.
        Try

            For Each item In input

                DecryptXNSystemValue(item, initInfo)

            Next

        Catch ex As Exception

            LogError(ex, True)

        End Try

    End Sub

    ''' <summary>
    ''' Spezielle Werte eines xnsystem-Eintrages verschlüsseln. 
    ''' </summary>
    Private Sub EncryptXNSystemValue(item As clsXNSystem,
                                     initInfo As clsIniOutput)

        ' Matching against BEZ is exact and case-sensitive. Decryption checks the same list,
        ' not XNSystemToDecryptBeforeSendToClient.
        If XNSystemToCrypt.Contains(item.BEZ) Then

            ' Empty or whitespace values stay as they are. IsCrypted keeps an already
            ' encrypted value from being encrypted twice.
            If Not String.IsNullOrWhiteSpace(item.WERTTEXT) AndAlso
               Not item.IsCrypted Then

                Try

                    ' WERTTEXT is assigned only when encryption returns, so after an exception
                    ' the old value stays.
                    item.WERTTEXT = BasicSiMonCrypt.EncryptWithParameters(item.WERTTEXT, initInfo.CryptPW, Nothing)

                Catch ex As Exception

                    LogError(ex, True)

                End Try

            End If

        End If

    End Sub

    ''' <summary>
    ''' Spezielle Werte eines xnsystem-Eintrages entschlüsseln. 
    ''' </summary>
    Private Sub DecryptXNSystemValue(item As clsXNSystem,
                                     initInfo As clsIniOutput)

        If XNSystemToCrypt.Contains(item.BEZ) Then

            ' Nothing here checks IsCrypted, so a plain value is also passed to decryption. If
            ' that throws, it is logged and WERTTEXT keeps its old value.
            If Not String.IsNullOrWhiteSpace(item.WERTTEXT) Then

                Try

                    item.WERTTEXT = BasicSiMonCrypt.DecryptWithParameters(item.WERTTEXT, initInfo.CryptPW, Nothing)

                Catch ex As Exception

                    LogError(ex, True)

                End Try

            End If

        End If

    End Sub

#End Region

End Module
