' Writes the configuration collections cached in clsCacheBase to text files in a given directory,
' each collection under its own file name. The methods that write a file follow one sequence:
' build an XmlSerializer for the collection type, serialize the collection into an in-memory
' StringWriter, optionally pass the whole XML string through the CryptWithSalt encrypter, then
' replace the target file's content with that text and a line break. The methods share only the
' cached collections of the class and do not depend on each other or on call order. Every failure
' is caught inside the method and passed to LogError, so callers never receive an exception.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.IO
Imports System.Xml.Serialization
Imports System.Collections.ObjectModel

Partial Public MustInherit Class clsCacheBase
    Inherits CommunityToolkit.Mvvm.ComponentModel.ObservableObject

    ''' <summary>
    ''' Serializes either the whole CachedMacroVorlagen collection or only the items passed in
    ''' SelectedItems to Macrovorlagen.txt inside directoryPath. onlySelected picks the source, and
    ''' SelectedItems is read only when onlySelected is True. When myEncrypter is given, it encrypts
    ''' the complete XML text before the text is written. The encrypter is passed ByRef but is never
    ''' reassigned here.
    ''' </summary>
    Public Sub ExportMacroVorlagen(directoryPath As String,
                                   Optional onlySelected As Boolean = False,
                                   Optional ByRef myEncrypter As CryptWithSalt = Nothing,
                                   Optional SelectedItems As System.Collections.IEnumerable = Nothing)
        Try
            ' Path.Combine joins the directory with the fixed name. For example, C:\Export and
            ' Macrovorlagen.txt give C:\Export\Macrovorlagen.txt. A Nothing directoryPath throws
            ' here and ends in the Catch.
            Dim fName As String = IO.Path.Combine(directoryPath, "Macrovorlagen.txt")
            ' sXML starts empty but is assigned on every path that reaches the file write, because
            ' any path that skips the assignment throws into the Catch first.
            Dim sXML As String = ""
            ' Both branches serialize as ObservableCollection(Of clsMacroVorlage), so the XML root
            ' element is the same whichever branch runs.
            Dim xSerializer As New XmlSerializer(GetType(ObservableCollection(Of clsMacroVorlage)))
            If onlySelected = False Then
                Using stringWriter As System.IO.StringWriter = New System.IO.StringWriter()

                    ' Serialization goes to memory first, so the file is touched only after the
                    ' whole XML and any encryption have succeeded. An exception up to this point
                    ' leaves an existing file unchanged.
                    xSerializer.Serialize(stringWriter, CachedMacroVorlagen)
                    If myEncrypter Is Nothing Then
                        sXML = stringWriter.ToString
                    Else
                        ' Encryption covers the entire XML document as one string. The file then
                        ' holds the encrypter's output plus a trailing line break, not readable
                        ' XML.
                        sXML = myEncrypter.Encrypt(stringWriter.ToString)
                    End If

                End Using
            Else
                ' The selection is copied into a collection of the serializer's own type because
                ' SelectedItems is only a non-generic IEnumerable. XmlSerializer rejects an object
                ' whose type differs from the one it was built for.
                Dim tmpList As New ObservableCollection(Of clsMacroVorlage)
                ' The For Each converts each element to clsMacroVorlage. A Nothing SelectedItems,
                ' or an element of another type, throws; the Catch logs it and no file is written.
                For Each CurItem As clsMacroVorlage In SelectedItems
                    tmpList.Add(CurItem)
                Next
                Using stringWriter As System.IO.StringWriter = New System.IO.StringWriter()

                    xSerializer.Serialize(stringWriter, tmpList)
                    If myEncrypter Is Nothing Then
                        sXML = stringWriter.ToString
                    Else
                        sXML = myEncrypter.Encrypt(stringWriter.ToString)
                    End If

                End Using
                tmpList = Nothing
            End If
            ' Both branches end in the same state. The StreamWriter(path) constructor opens the
            ' file for overwrite, not append, so the previous content is replaced by sXML followed
            ' by a line break. When the file is missing, it is first created empty and its handle
            ' closed by Dispose. A directory that does not exist makes File.Create throw
            ' DirectoryNotFoundException, which goes to the Catch.
            If Not IO.File.Exists(fName) Then '   änderung von exists nach not exists
                System.IO.File.Create(fName).Dispose()
                ' StreamWriter writes UTF-8 by default. The XML declaration produced through the
                ' StringWriter names utf-16, because StringWriter reports UTF-16 as its encoding.
                Dim writer As System.IO.TextWriter = New System.IO.StreamWriter(fName)
                writer.WriteLine(sXML)
                writer.Close()
            Else
                Dim writer As System.IO.TextWriter = New System.IO.StreamWriter(fName)
                ' Writing an empty string adds nothing; the truncation comes from opening the
                ' StreamWriter. After this branch the file holds exactly sXML and one line break,
                ' the same as after the first branch.
                writer.Write("")
                writer.WriteLine(sXML)
                writer.Close()
            End If
        Catch ex As Exception
            ' Any exception from serialization, encryption or file access is logged through
            ' LogError and swallowed. The caller cannot tell whether the file was written.
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the whole CachedExports collection to Exports.txt with the same serialize, optionally
    ''' encrypt and overwrite sequence as the template export, without a selection option.
    ''' </summary>
    Public Sub ExportExport(directoryPath As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)
        Try
            Dim fName As String = IO.Path.Combine(directoryPath, "Exports.txt")
            Dim sXML As String = ""
            Dim xSerializer As New XmlSerializer(GetType(ObservableCollection(Of clsExport)))
            Using stringWriter As System.IO.StringWriter = New System.IO.StringWriter()

                ' An empty CachedExports still serializes to a document with an empty root
                ' element, so the file is rewritten rather than left with older content.
                xSerializer.Serialize(stringWriter, CachedExports)
                If myEncrypter Is Nothing Then
                    sXML = stringWriter.ToString
                Else
                    sXML = myEncrypter.Encrypt(stringWriter.ToString)
                End If

            End Using
            If Not IO.File.Exists(fName) Then '   änderung von exists nach not exists
                System.IO.File.Create(fName).Dispose()
                Dim writer As System.IO.TextWriter = New System.IO.StreamWriter(fName)
                writer.WriteLine(sXML)
                writer.Close()
            Else
                Dim writer As System.IO.TextWriter = New System.IO.StreamWriter(fName)
                writer.Write("")
                writer.WriteLine(sXML)
                writer.Close()
            End If
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    Public Sub ExportModBus(directoryPath As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)
        Try

        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Exports ConfigNModBusMaster_Collect as ObservableCollection(Of clsConfigNModBusMaster) to
    ''' ModBusMaster.txt. The slave export below uses its own collection, type and file, so master
    ''' and slave settings never share a file.
    ''' </summary>
    Public Sub ExportModBusMaster(directoryPath As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)
        Try
            Dim fName As String = IO.Path.Combine(directoryPath, "ModBusMaster.txt")
            Dim sXML As String = ""
            Dim xSerializer As New XmlSerializer(GetType(ObservableCollection(Of clsConfigNModBusMaster)))
            Using stringWriter As System.IO.StringWriter = New System.IO.StringWriter()

                ' At run time the collection must be exactly the serializer's type. XmlSerializer
                ' refuses an object of another type with an InvalidOperationException, which the
                ' Catch logs.
                xSerializer.Serialize(stringWriter, ConfigNModBusMaster_Collect)
                If myEncrypter Is Nothing Then
                    sXML = stringWriter.ToString
                Else
                    sXML = myEncrypter.Encrypt(stringWriter.ToString)
                End If

            End Using
            If Not IO.File.Exists(fName) Then '   änderung von exists nach not exists
                System.IO.File.Create(fName).Dispose()
                Dim writer As System.IO.TextWriter = New System.IO.StreamWriter(fName)
                writer.WriteLine(sXML)
                writer.Close()
            Else
                Dim writer As System.IO.TextWriter = New System.IO.StreamWriter(fName)
                writer.Write("")
                writer.WriteLine(sXML)
                writer.Close()
            End If
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Same sequence for ConfigNModBusSlave_Collect, serialized as ObservableCollection(Of
    ''' clsConfigNModbusSlave), into ModBusSlave.txt.
    ''' </summary>
    Public Sub ExportModBusSlave(directoryPath As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)
        Try
            Dim fName As String = IO.Path.Combine(directoryPath, "ModBusSlave.txt")
            Dim sXML As String = ""
            Dim xSerializer As New XmlSerializer(GetType(ObservableCollection(Of clsConfigNModbusSlave)))
            Using stringWriter As System.IO.StringWriter = New System.IO.StringWriter()

                xSerializer.Serialize(stringWriter, ConfigNModBusSlave_Collect)
                If myEncrypter Is Nothing Then
                    sXML = stringWriter.ToString
                Else
                    sXML = myEncrypter.Encrypt(stringWriter.ToString)
                End If

            End Using
            If Not IO.File.Exists(fName) Then '   änderung von exists nach not exists
                System.IO.File.Create(fName).Dispose()
                Dim writer As System.IO.TextWriter = New System.IO.StreamWriter(fName)
                writer.WriteLine(sXML)
                writer.Close()
            Else
                ' If the existing file is held open by another process, this constructor throws an
                ' IOException. The old content then stays in place and the error is logged.
                Dim writer As System.IO.TextWriter = New System.IO.StreamWriter(fName)
                writer.Write("")
                writer.WriteLine(sXML)
                writer.Close()
            End If
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Exports CachedImages, typed as ObservableCollection(Of clsBilder), to Bilder.txt. What ends
    ''' up in the file for each item depends on the public members and serialization attributes of
    ''' clsBilder.
    ''' </summary>
    Public Sub ExportBilder(directoryPath As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)
        Try
            Dim fName As String = IO.Path.Combine(directoryPath, "Bilder.txt")
            Dim sXML As String = ""
            Dim xSerializer As New XmlSerializer(GetType(ObservableCollection(Of clsBilder)))
            Using stringWriter As System.IO.StringWriter = New System.IO.StringWriter()

                xSerializer.Serialize(stringWriter, CachedImages)
                If myEncrypter Is Nothing Then
                    sXML = stringWriter.ToString
                Else
                    sXML = myEncrypter.Encrypt(stringWriter.ToString)
                End If

            End Using
            If Not IO.File.Exists(fName) Then '   änderung von exists nach not exists
                System.IO.File.Create(fName).Dispose()
                Dim writer As System.IO.TextWriter = New System.IO.StreamWriter(fName)
                writer.WriteLine(sXML)
                writer.Close()
            Else
                Dim writer As System.IO.TextWriter = New System.IO.StreamWriter(fName)
                writer.Write("")
                writer.WriteLine(sXML)
                writer.Close()
            End If
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Overload that fixes the file name to DataKonfigs.txt and forwards the encrypter to the
    ''' overload taking a file name.
    ''' </summary>
    Public Sub ExportDataKonfigs(directoryPath As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)
        ExportDataKonfigs(directoryPath, "DataKonfigs.txt", myEncrypter)
    End Sub

    ''' <summary>
    ''' Writes entries of NewDKCacheDictionary to fileName in directoryPath. Unlike the other
    ''' exports, it filters the entries first and serializes a List rather than an
    ''' ObservableCollection.
    ''' </summary>
    Public Sub ExportDataKonfigs(directoryPath As String, fileName As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)
        Try
            Dim fName As String = IO.Path.Combine(directoryPath, fileName)
            Dim sXML As String = ""
            ' Built for List(Of clsDataKonfig) so that it matches the ToList result handed to
            ' Serialize below.
            Dim xSerializer As New XmlSerializer(GetType(List(Of clsDataKonfig)))
            Using stringWriter As System.IO.StringWriter = New System.IO.StringWriter()

                ' Only values whose ID is zero or more and whose name does not start with @ are
                ' kept, in the dictionary's enumeration order. For example, ID 5 named Pump is
                ' kept, ID -1 named Pump is dropped, and ID 3 named @Temp is dropped. AndAlso
                ' means sName is checked only when the ID test passed. An empty sName makes
                ' sName(0) throw IndexOutOfRangeException, and a Nothing sName throws
                ' NullReferenceException. Either ends in the Catch before any file is written,
                ' because ToList runs the filter first.
                xSerializer.Serialize(stringWriter, NewDKCacheDictionary.Values.Where(Function(x) As Boolean
                                                                                          Return (x.ID >= 0 AndAlso x.sName(0) <> "@")
                                                                                      End Function).ToList)
                If myEncrypter Is Nothing Then
                    sXML = stringWriter.ToString
                Else
                    sXML = myEncrypter.Encrypt(stringWriter.ToString)
                End If

            End Using
            If Not IO.File.Exists(fName) Then '   änderung von exists nach not exists
                System.IO.File.Create(fName).Dispose()
                Dim writer As System.IO.TextWriter = New System.IO.StreamWriter(fName)
                writer.WriteLine(sXML)
                writer.Close()
            Else
                Dim writer As System.IO.TextWriter = New System.IO.StreamWriter(fName)
                writer.Write("")
                writer.WriteLine(sXML)
                writer.Close()
            End If
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Exports the mail client settings held in CachedMailClients to Mailing.txt.
    ''' </summary>
    Public Sub ExportMailClients(directoryPath As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)
        Try
            Dim fName As String = IO.Path.Combine(directoryPath, "Mailing.txt")
            Dim sXML As String = ""
            Dim xSerializer As New XmlSerializer(GetType(ObservableCollection(Of clsMail)))
            Using stringWriter As System.IO.StringWriter = New System.IO.StringWriter()

                ' CachedMailClients is wrapped in a new ObservableCollection(Of clsMail) so the
                ' object given to Serialize has exactly the serializer's type, whatever collection
                ' type CachedMailClients itself has.
                xSerializer.Serialize(stringWriter, New ObservableCollection(Of clsMail)(CachedMailClients))
                If myEncrypter Is Nothing Then
                    sXML = stringWriter.ToString
                Else
                    sXML = myEncrypter.Encrypt(stringWriter.ToString)
                End If

            End Using
            If Not IO.File.Exists(fName) Then '   änderung von exists nach not exists
                System.IO.File.Create(fName).Dispose()
                Dim writer As System.IO.TextWriter = New System.IO.StreamWriter(fName)
                writer.WriteLine(sXML)
                writer.Close()
            Else
                Dim writer As System.IO.TextWriter = New System.IO.StreamWriter(fName)
                writer.Write("")
                writer.WriteLine(sXML)
                writer.Close()
            End If
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Exports ConfigCGIRead_Collect_Data to ConfigCMICGIDATA.txt. ConfigCMICGINET.txt further down
    ''' comes from a separate collection, ConfigCGIRead_Collect_Net, with its own item type.
    ''' </summary>
    Public Sub ExportConfigCMICGIDATA(directoryPath As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)
        Try
            Dim fName As String = IO.Path.Combine(directoryPath, "ConfigCMICGIDATA.txt")
            Dim sXML As String = ""
            Dim xSerializer As New XmlSerializer(GetType(ObservableCollection(Of clsConfigCMICGIDATA)))
            Using stringWriter As System.IO.StringWriter = New System.IO.StringWriter()

                xSerializer.Serialize(stringWriter, ConfigCGIRead_Collect_Data)
                If myEncrypter Is Nothing Then
                    sXML = stringWriter.ToString
                Else
                    sXML = myEncrypter.Encrypt(stringWriter.ToString)
                End If

            End Using
            If Not IO.File.Exists(fName) Then '   änderung von exists nach not exists
                System.IO.File.Create(fName).Dispose()
                Dim writer As System.IO.TextWriter = New System.IO.StreamWriter(fName)
                writer.WriteLine(sXML)
                writer.Close()
            Else
                Dim writer As System.IO.TextWriter = New System.IO.StreamWriter(fName)
                writer.Write("")
                writer.WriteLine(sXML)
                writer.Close()
            End If
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' The UDP read and write exports share the item type clsConfigUDPCMI but use different
    ''' collections and files: ConfigUDPCMIRead.txt here and ConfigUDPCMIWrite.txt in the next
    ''' method.
    ''' </summary>
    Public Sub ExportConfigUDPCMIRead(directoryPath As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)
        Try
            Dim fName As String = IO.Path.Combine(directoryPath, "ConfigUDPCMIRead.txt")
            Dim sXML As String = ""
            Dim xSerializer As New XmlSerializer(GetType(ObservableCollection(Of clsConfigUDPCMI)))
            Using stringWriter As System.IO.StringWriter = New System.IO.StringWriter()

                xSerializer.Serialize(stringWriter, ConfigUDPCMIRead_Collect)
                If myEncrypter Is Nothing Then
                    sXML = stringWriter.ToString
                Else
                    sXML = myEncrypter.Encrypt(stringWriter.ToString)
                End If

            End Using
            If Not IO.File.Exists(fName) Then '   änderung von exists nach not exists
                System.IO.File.Create(fName).Dispose()
                Dim writer As System.IO.TextWriter = New System.IO.StreamWriter(fName)
                writer.WriteLine(sXML)
                writer.Close()
            Else
                Dim writer As System.IO.TextWriter = New System.IO.StreamWriter(fName)
                writer.Write("")
                writer.WriteLine(sXML)
                writer.Close()
            End If
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    Public Sub ExportConfigUDPCMIWrite(directoryPath As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)
        Try
            Dim fName As String = IO.Path.Combine(directoryPath, "ConfigUDPCMIWrite.txt")
            Dim sXML As String = ""
            Dim xSerializer As New XmlSerializer(GetType(ObservableCollection(Of clsConfigUDPCMI)))
            Using stringWriter As System.IO.StringWriter = New System.IO.StringWriter()

                ' This uses its own serializer instance of the same type as the read export. Each
                ' method constructs its serializer, so no export relies on another having run
                ' first.
                xSerializer.Serialize(stringWriter, ConfigUDPCMIWrite_Collect)
                If myEncrypter Is Nothing Then
                    sXML = stringWriter.ToString
                Else
                    sXML = myEncrypter.Encrypt(stringWriter.ToString)
                End If

            End Using
            If Not IO.File.Exists(fName) Then '   änderung von exists nach not exists
                System.IO.File.Create(fName).Dispose()
                Dim writer As System.IO.TextWriter = New System.IO.StreamWriter(fName)
                writer.WriteLine(sXML)
                writer.Close()
            Else
                Dim writer As System.IO.TextWriter = New System.IO.StreamWriter(fName)
                writer.Write("")
                writer.WriteLine(sXML)
                writer.Close()
            End If
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub


    ''' <summary>
    ''' Exports ConfigCGIRead_Collect_Net, typed ObservableCollection(Of clsConfigCMICGINET), to
    ''' ConfigCMICGINET.txt.
    ''' </summary>
    Public Sub ExportConfigCMICGINET(directoryPath As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)
        Try
            Dim fName As String = IO.Path.Combine(directoryPath, "ConfigCMICGINET.txt")
            Dim sXML As String = ""
            Dim xSerializer As New XmlSerializer(GetType(ObservableCollection(Of clsConfigCMICGINET)))
            Using stringWriter As System.IO.StringWriter = New System.IO.StringWriter()

                xSerializer.Serialize(stringWriter, ConfigCGIRead_Collect_Net)
                If myEncrypter Is Nothing Then
                    sXML = stringWriter.ToString
                Else
                    sXML = myEncrypter.Encrypt(stringWriter.ToString)
                End If

            End Using
            If Not IO.File.Exists(fName) Then '   änderung von exists nach not exists
                System.IO.File.Create(fName).Dispose()
                Dim writer As System.IO.TextWriter = New System.IO.StreamWriter(fName)
                writer.WriteLine(sXML)
                writer.Close()
            Else
                Dim writer As System.IO.TextWriter = New System.IO.StreamWriter(fName)
                writer.Write("")
                writer.WriteLine(sXML)
                writer.Close()
            End If
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Exports ConfigKNXNet_Collect as ObservableCollection(Of clsConfigKNXNet) to
    ''' ConfigKNXNet.txt.
    ''' </summary>
    Public Sub ExportConfigKNXNet(directoryPath As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)
        Try
            Dim fName As String = IO.Path.Combine(directoryPath, "ConfigKNXNet.txt")
            Dim sXML As String = ""
            Dim xSerializer As New XmlSerializer(GetType(ObservableCollection(Of clsConfigKNXNet)))
            Using stringWriter As System.IO.StringWriter = New System.IO.StringWriter()

                xSerializer.Serialize(stringWriter, ConfigKNXNet_Collect)
                If myEncrypter Is Nothing Then
                    sXML = stringWriter.ToString
                Else
                    sXML = myEncrypter.Encrypt(stringWriter.ToString)
                End If

            End Using
            If Not IO.File.Exists(fName) Then '   änderung von exists nach not exists
                System.IO.File.Create(fName).Dispose()
                Dim writer As System.IO.TextWriter = New System.IO.StreamWriter(fName)
                writer.WriteLine(sXML)
                writer.Close()
            Else
                Dim writer As System.IO.TextWriter = New System.IO.StreamWriter(fName)
                writer.Write("")
                writer.WriteLine(sXML)
                writer.Close()
            End If
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Exports ConfigBACnetTransport_Collect, whose items are clsBACnetTransport, to
    ''' ConfigBACnetT.txt.
    ''' </summary>
    Public Sub ExportConfigBACnetT(directoryPath As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)
        Try
            Dim fName As String = IO.Path.Combine(directoryPath, "ConfigBACnetT.txt")
            Dim sXML As String = ""
            Dim xSerializer As New XmlSerializer(GetType(ObservableCollection(Of clsBACnetTransport)))
            Using stringWriter As System.IO.StringWriter = New System.IO.StringWriter()

                xSerializer.Serialize(stringWriter, ConfigBACnetTransport_Collect)
                If myEncrypter Is Nothing Then
                    sXML = stringWriter.ToString
                Else
                    sXML = myEncrypter.Encrypt(stringWriter.ToString)
                End If

            End Using
            If Not IO.File.Exists(fName) Then '   änderung von exists nach not exists
                System.IO.File.Create(fName).Dispose()
                Dim writer As System.IO.TextWriter = New System.IO.StreamWriter(fName)
                writer.WriteLine(sXML)
                writer.Close()
            Else
                Dim writer As System.IO.TextWriter = New System.IO.StreamWriter(fName)
                writer.Write("")
                writer.WriteLine(sXML)
                writer.Close()
            End If
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Writes ConfigBACnetServerProperty_Collect to ConfigBACnetSP.txt. The file name is not
    ''' derived from the method name, so a search for one will not find the other.
    ''' </summary>
    Public Sub ExportConfigBacNetServer(directoryPath As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)
        Try
            Dim fName As String = IO.Path.Combine(directoryPath, "ConfigBACnetSP.txt")
            Dim sXML As String = ""
            Dim xSerializer As New XmlSerializer(GetType(ObservableCollection(Of clsBACnetServerProperty)))
            Using stringWriter As System.IO.StringWriter = New System.IO.StringWriter()

                xSerializer.Serialize(stringWriter, ConfigBACnetServerProperty_Collect)
                If myEncrypter Is Nothing Then
                    sXML = stringWriter.ToString
                Else
                    sXML = myEncrypter.Encrypt(stringWriter.ToString)
                End If

            End Using
            If Not IO.File.Exists(fName) Then '   änderung von exists nach not exists
                System.IO.File.Create(fName).Dispose()
                Dim writer As System.IO.TextWriter = New System.IO.StreamWriter(fName)
                writer.WriteLine(sXML)
                writer.Close()
            Else
                Dim writer As System.IO.TextWriter = New System.IO.StreamWriter(fName)
                writer.Write("")
                writer.WriteLine(sXML)
                writer.Close()
            End If
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Exports ConfigBeckhoff_Collect as ObservableCollection(Of clsConfigBeckhoffNet) to
    ''' ConfigBeckhoff.txt.
    ''' </summary>
    Public Sub ExportConfigBeckhoff(directoryPath As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)
        Try
            Dim fName As String = IO.Path.Combine(directoryPath, "ConfigBeckhoff.txt")
            Dim sXML As String = ""
            Dim xSerializer As New XmlSerializer(GetType(ObservableCollection(Of clsConfigBeckhoffNet)))
            Using stringWriter As System.IO.StringWriter = New System.IO.StringWriter()

                xSerializer.Serialize(stringWriter, ConfigBeckhoff_Collect)
                If myEncrypter Is Nothing Then
                    sXML = stringWriter.ToString
                Else
                    sXML = myEncrypter.Encrypt(stringWriter.ToString)
                End If

            End Using
            If Not IO.File.Exists(fName) Then '   änderung von exists nach not exists
                System.IO.File.Create(fName).Dispose()
                Dim writer As System.IO.TextWriter = New System.IO.StreamWriter(fName)
                writer.WriteLine(sXML)
                writer.Close()
            Else
                ' A read-only existing file makes this constructor throw
                ' UnauthorizedAccessException. The old content remains and the error is only
                ' logged.
                Dim writer As System.IO.TextWriter = New System.IO.StreamWriter(fName)
                writer.Write("")
                writer.WriteLine(sXML)
                writer.Close()
            End If
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Exports ConfigOPCClient_Collect to ConfigOPC.txt, a shorter name than the method name.
    ''' </summary>
    Public Sub ExportOPCClients(directoryPath As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)
        Try
            Dim fName As String = IO.Path.Combine(directoryPath, "ConfigOPC.txt")
            Dim sXML As String = ""
            Dim xSerializer As New XmlSerializer(GetType(ObservableCollection(Of clsConfigOPCClient)))
            Using stringWriter As System.IO.StringWriter = New System.IO.StringWriter()

                xSerializer.Serialize(stringWriter, ConfigOPCClient_Collect)
                If myEncrypter Is Nothing Then
                    sXML = stringWriter.ToString
                Else
                    sXML = myEncrypter.Encrypt(stringWriter.ToString)
                End If

            End Using

            If Not IO.File.Exists(fName) Then '   änderung von exists nach not exists
                System.IO.File.Create(fName).Dispose()
                Dim writer As System.IO.TextWriter = New System.IO.StreamWriter(fName)
                writer.WriteLine(sXML)
                writer.Close()
            Else
                Dim writer As System.IO.TextWriter = New System.IO.StreamWriter(fName)
                writer.Write("")
                writer.WriteLine(sXML)
                writer.Close()
            End If
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Exports ConfigSNMPManager_Collect, items of clsConfigSNMPManager, to ConfigSNMP.txt.
    ''' </summary>
    Public Sub ExportConfigSNMP(directoryPath As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)
        Try
            Dim fName As String = IO.Path.Combine(directoryPath, "ConfigSNMP.txt")
            Dim sXML As String = ""
            Dim xSerializer As New XmlSerializer(GetType(ObservableCollection(Of clsConfigSNMPManager)))
            Using stringWriter As System.IO.StringWriter = New System.IO.StringWriter()

                xSerializer.Serialize(stringWriter, ConfigSNMPManager_Collect)
                If myEncrypter Is Nothing Then
                    sXML = stringWriter.ToString
                Else
                    sXML = myEncrypter.Encrypt(stringWriter.ToString)
                End If

            End Using
            If Not IO.File.Exists(fName) Then '   änderung von exists nach not exists
                System.IO.File.Create(fName).Dispose()
                Dim writer As System.IO.TextWriter = New System.IO.StreamWriter(fName)
                writer.WriteLine(sXML)
                writer.Close()
            Else
                Dim writer As System.IO.TextWriter = New System.IO.StreamWriter(fName)
                writer.Write("")
                writer.WriteLine(sXML)
                writer.Close()
            End If
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' API class definitions and API method definitions go to two separate files:
    ''' ConfigAPIClasses.txt here and ConfigAPIMethods.txt in the next method.
    ''' </summary>
    Public Sub ExportConfigAPIClasses(directoryPath As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)
        Try
            Dim fName As String = IO.Path.Combine(directoryPath, "ConfigAPIClasses.txt")
            Dim sXML As String = ""
            Dim xSerializer As New XmlSerializer(GetType(ObservableCollection(Of clsConfigApiClass)))
            Using stringWriter As System.IO.StringWriter = New System.IO.StringWriter()

                xSerializer.Serialize(stringWriter, ConfigApiClass_Collect)
                If myEncrypter Is Nothing Then
                    sXML = stringWriter.ToString
                Else
                    sXML = myEncrypter.Encrypt(stringWriter.ToString)
                End If

            End Using
            If Not IO.File.Exists(fName) Then '   änderung von exists nach not exists
                System.IO.File.Create(fName).Dispose()
                Dim writer As System.IO.TextWriter = New System.IO.StreamWriter(fName)
                writer.WriteLine(sXML)
                writer.Close()
            Else
                Dim writer As System.IO.TextWriter = New System.IO.StreamWriter(fName)
                writer.Write("")
                writer.WriteLine(sXML)
                writer.Close()
            End If
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Exports ConfigApiMethod_Collect as ObservableCollection(Of clsConfigApiMethod) to
    ''' ConfigAPIMethods.txt, with the same optional encryption as every other export.
    ''' </summary>
    Public Sub ExportConfigAPIMethods(directoryPath As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)
        Try
            Dim fName As String = IO.Path.Combine(directoryPath, "ConfigAPIMethods.txt")
            Dim sXML As String = ""
            Dim xSerializer As New XmlSerializer(GetType(ObservableCollection(Of clsConfigApiMethod)))
            Using stringWriter As System.IO.StringWriter = New System.IO.StringWriter()

                xSerializer.Serialize(stringWriter, ConfigApiMethod_Collect)
                If myEncrypter Is Nothing Then
                    sXML = stringWriter.ToString
                Else
                    sXML = myEncrypter.Encrypt(stringWriter.ToString)
                End If

            End Using
            If Not IO.File.Exists(fName) Then '   änderung von exists nach not exists
                System.IO.File.Create(fName).Dispose()
                Dim writer As System.IO.TextWriter = New System.IO.StreamWriter(fName)
                writer.WriteLine(sXML)
                writer.Close()
            Else
                Dim writer As System.IO.TextWriter = New System.IO.StreamWriter(fName)
                writer.Write("")
                writer.WriteLine(sXML)
                writer.Close()
            End If
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

End Class
