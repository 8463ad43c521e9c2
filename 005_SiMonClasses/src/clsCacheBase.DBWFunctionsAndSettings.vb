' Holds part of a cache base class that raises property-change notifications: XML export and
' import of configuration collections, helper functions tagged for discovery through reflection,
' macro error lookup and the application's setting properties. Each export turns an in-memory
' collection into XML, can encrypt that text, and overwrites a fixed file in the given folder,
' while StartImport hands the same folder to an importer object. FillXNSystemVariables copies
' named system entries into the setting properties, and Cleanup empties the cached collections and
' dictionaries. The macro helpers rely on LastCompiledMacroCode being set before an error is
' looked up, so that a stack-trace line number can be mapped back to the code text.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Xml
Imports System.Xml.Serialization
Imports SiMon_Logging
Partial Public MustInherit Class clsCacheBase
    Inherits CommunityToolkit.Mvvm.ComponentModel.ObservableObject

#Region "Cache Config In- and Exporter"

    ''' <summary>
    ''' Exports the collection ConfigBACnetProperty_Collect to an XML file in the specified directory.
    ''' </summary>
    ''' <param name="directoryPath">The path where the XML file will be saved.</param>
    Public Sub ExportConfigBACnetP(directoryPath As String,
                                   Optional ByRef myEncrypter As CryptWithSalt = Nothing)
        ' Any exception raised while building, encrypting or writing the text is only logged, so a
        ' failed export leaves no sign for the caller apart from the log.
        Try
            ' Kombinieren Sie den Verzeichnispfad mit dem Dateinamen
            Dim fullFilePath As String = IO.Path.Combine(directoryPath, "ConfigBACnetP.txt")

            ' Holds the file payload: plain XML when no encrypter is passed, otherwise the
            ' encrypter's output for that XML.
            Dim sText As String = ""

            ' Erstellen Sie eine Instanz des XmlSerializer für den Typ ObservableCollection(Of clsBACnetProperty)
            Dim serializer As New XmlSerializer(GetType(ObservableCollection(Of clsBACnetProperty)))

            ' Verwenden Sie einen StringWriter, um den XML-Inhalt in einen String zu schreiben
            Using stringWriter As New StringWriter()
                ' Serialisieren Sie die ConfigBACnetProperty_Collect-Sammlung zu XML
                serializer.Serialize(stringWriter, ConfigBACnetProperty_Collect)

                ' Encryption is optional; passing Nothing writes readable XML, and the file name
                ' stays the same either way.
                If myEncrypter Is Nothing Then
                    sText = stringWriter.ToString()
                Else
                    sText = myEncrypter.Encrypt(stringWriter.ToString())
                End If

            End Using

            ' Erstellen oder überschreiben Sie die Datei am angegebenen Speicherort
            If IO.File.Exists(fullFilePath) = False Then
                ' The handle from File.Create is disposed at once so that the StreamWriter below
                ' can open the same file without a sharing conflict.
                IO.File.Create(fullFilePath).Dispose()
                Dim objWriter As New IO.StreamWriter(fullFilePath)
                objWriter.WriteLine(sText)
                objWriter.Close()
            Else
                ' A StreamWriter opened on a path replaces any existing content, so the file ends
                ' up holding only the new payload followed by a line break.
                Dim objWriter As New IO.StreamWriter(fullFilePath)
                objWriter.Write("")
                objWriter.WriteLine(sText)
                objWriter.Close()
            End If

        Catch ex As Exception
            ' Export errors are logged here and not rethrown.
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Exports the collection ConfigKNXDataR_Collect to an XML file in the specified directory.
    ''' </summary>
    ''' <param name="directoryPath">The path where the XML file will be saved.</param>
    Public Sub ExportConfigKNXr(directoryPath As String,
                                Optional ByRef myEncrypter As CryptWithSalt = Nothing)
        ' Same flow as the BACnet export: serialize, optionally encrypt, then overwrite
        ' ConfigKNXr.txt in the given folder.
        Try
            ' Kombinieren Sie den Verzeichnispfad mit dem Dateinamen
            Dim fullFilePath As String = IO.Path.Combine(directoryPath, "ConfigKNXr.txt")

            Dim sText As String = ""

            ' Erstellen Sie eine Instanz des XmlSerializer für den Typ ObservableCollection(Of clsConfigKNXData)
            Dim serializer As New XmlSerializer(GetType(ObservableCollection(Of clsConfigKNXData)))

            ' Verwenden Sie einen StringWriter, um den XML-Inhalt in einen String zu schreiben
            Using stringWriter As New StringWriter()
                ' Serialisieren Sie die ConfigKNXDataR_Collect-Sammlung zu XML
                serializer.Serialize(stringWriter, ConfigKNXDataR_Collect)

                If myEncrypter Is Nothing Then
                    sText = stringWriter.ToString()
                Else
                    sText = myEncrypter.Encrypt(stringWriter.ToString())
                End If

            End Using

            ' Erstellen oder überschreiben Sie die Datei am angegebenen Speicherort
            If IO.File.Exists(fullFilePath) = False Then
                ' Creating the file first and disposing the handle right away lets the
                ' StreamWriter open it afterwards.
                IO.File.Create(fullFilePath).Dispose()
                Dim objWriter As New IO.StreamWriter(fullFilePath)
                objWriter.WriteLine(sText)
                objWriter.Close()
            Else
                ' Opening the writer truncates the existing file, so old entries do not survive a
                ' shorter export.
                Dim objWriter As New IO.StreamWriter(fullFilePath)
                objWriter.Write("")
                objWriter.WriteLine(sText)
                objWriter.Close()
            End If

        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Exports the collection ConfigKNXDataW_Collect to an XML file in the specified directory.
    ''' </summary>
    ''' <param name="directoryPath">The path where the XML file will be saved.</param>
    Public Sub ExportConfigKNXw(directoryPath As String,
                                Optional ByRef myEncrypter As CryptWithSalt = Nothing)
        ' Writes ConfigKNXw.txt by the same steps as the other exports; failures are only logged.
        Try
            ' Kombinieren Sie den Verzeichnispfad mit dem Dateinamen
            Dim fullFilePath As String = IO.Path.Combine(directoryPath, "ConfigKNXw.txt")

            Dim sText As String = ""

            ' Erstellen Sie eine Instanz des XmlSerializer für den Typ ObservableCollection(Of clsConfigKNXData)
            Dim serializer As New XmlSerializer(GetType(ObservableCollection(Of clsConfigKNXData)))

            ' Verwenden Sie einen StringWriter, um den XML-Inhalt in einen String zu schreiben
            Using stringWriter As New StringWriter()
                ' Serialisieren Sie die ConfigKNXDataW_Collect-Sammlung zu XML
                serializer.Serialize(stringWriter, ConfigKNXDataW_Collect)
                ' The encrypter is used only when the caller supplies one; otherwise the XML text
                ' goes to disk as it is.
                If myEncrypter Is Nothing Then
                    sText = stringWriter.ToString()
                Else
                    sText = myEncrypter.Encrypt(stringWriter.ToString())
                End If

            End Using

            ' Erstellen oder überschreiben Sie die Datei am angegebenen Speicherort
            If IO.File.Exists(fullFilePath) = False Then
                ' Disposing the new file's handle at once frees it for the writer below.
                IO.File.Create(fullFilePath).Dispose()
                Dim objWriter As New IO.StreamWriter(fullFilePath)
                objWriter.WriteLine(sText)
                objWriter.Close()
            Else
                Dim objWriter As New IO.StreamWriter(fullFilePath)
                objWriter.Write("")
                objWriter.WriteLine(sText)
                objWriter.Close()
            End If

        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Exports the collection CachedHostWebsocketConnectors to an XML file in the specified directory.
    ''' </summary>
    ''' <param name="directoryPath">The path where the XML file will be saved.</param>
    Public Sub ExportHostWebsocketConnector(directoryPath As String,
                                            Optional ByRef myEncrypter As CryptWithSalt = Nothing)
        ' Writes the cached websocket connector list to HostWebsocketConnector.txt by the same
        ' steps: serialize, optionally encrypt, overwrite.
        Try
            ' Kombinieren Sie den Verzeichnispfad mit dem Dateinamen
            Dim fullFilePath As String = IO.Path.Combine(directoryPath, "HostWebsocketConnector.txt")

            Dim sText As String = ""

            ' Erstellen Sie eine Instanz des XmlSerializer für den Typ ObservableCollection(Of clsHostWebsocketConnector)
            Dim serializer As New XmlSerializer(GetType(ObservableCollection(Of clsHostWebsocketConnector)))

            ' Verwenden Sie einen StringWriter, um den XML-Inhalt in einen String zu schreiben
            Using stringWriter As New StringWriter()
                ' Serialisieren Sie die CachedHostWebsocketConnectors-Sammlung zu XML
                serializer.Serialize(stringWriter, CachedHostWebsocketConnectors)
                ' With no encrypter the file holds readable XML; with one, it holds the encrypted
                ' form of that XML.
                If myEncrypter Is Nothing Then
                    sText = stringWriter.ToString()
                Else
                    sText = myEncrypter.Encrypt(stringWriter.ToString())
                End If

            End Using

            ' Erstellen oder überschreiben Sie die Datei am angegebenen Speicherort
            If IO.File.Exists(fullFilePath) = False Then
                ' The new file is released at once so the StreamWriter can reopen it by path.
                IO.File.Create(fullFilePath).Dispose()
                Dim objWriter As New IO.StreamWriter(fullFilePath)
                objWriter.WriteLine(sText)
                objWriter.Close()
            Else
                Dim objWriter As New IO.StreamWriter(fullFilePath)
                objWriter.Write("")
                objWriter.WriteLine(sText)
                objWriter.Close()
            End If

        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the importer's success flag; moduleWithError is passed through by reference, so
    ''' whatever the importer writes to it reaches this caller.
    ''' </summary>
    Function StartImport(DirPath As String,
                         Optional skipEncryption As Boolean = False,
                         Optional CryptPass As String = "",
                         Optional threadContext As SynchronizationContext = Nothing,
                         Optional ByRef moduleWithError As String = "",
                         Optional progress As IProgress(Of clsDateString) = Nothing) As Boolean

        ' A new importer is built for each call and given this cache together with xNetAES and
        ' AES_Salt, so it works against this instance's collections.
        Dim importer As New CacheImporter(Me, xNetAES, AES_Salt)
        Return importer.StartImportFromFile(DirPath, skipEncryption, CryptPass, threadContext, moduleWithError, progress)
    End Function

#End Region


#Region "DBW Standard Functions"

    ''' <summary>
    ''' Does nothing here; a derived class can override it to receive background log messages.
    ''' </summary>
    Public Overridable Sub AddBackgroundLogMessage(message As clsDateString)
    End Sub

    ''' <summary>
    ''' Does nothing here; a derived class can override it to clear its background log.
    ''' </summary>
    Public Overridable Sub ClearBackgroundLogMessage()
    End Sub

    ''' <summary>
    ''' Releases the given DB-Objects
    ''' </summary>
    <DBWFunction("DBWReleaseDBObjects", CodeSample:="SI.DBWReleaseDBObjects(dbconnection, dbcommand, dbreader)", Description:="Releases the given DB-Objects")>
    Public Sub DBWReleaseDBObjects(ByRef someConnection As System.Data.Common.DbConnection,
                         ByRef someCommand As System.Data.Common.DbCommand,
                         ByRef someReader As System.Data.Common.DbDataReader)
        ' Objects are released in the order connection, command, reader, and Nothing arguments are
        ' skipped; if one release throws, the rest are not released and the error is only logged.
        Try
            If someConnection IsNot Nothing Then DBWReleaseDBObject(someConnection)
            If someCommand IsNot Nothing Then DBWReleaseDBObject(someCommand)
            If someReader IsNot Nothing Then DBWReleaseDBObject(someReader)
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Changes the dk found by name based on the ChangeDictionary
    ''' </summary>
    <DBWFunction("DBWDKSetProperty", CodeSample:="Dim result as Integer = SI.DBWDKSetProperty(dkname, ChangeDict)", Description:="Changes the dk found by name based on the ChangeDictionary")>
    Public Function DBWDKSetProperty(ByRef sName As String, ByRef ChangeDict As Dictionary(Of clsDataKonfig.enumDKProperties, Object)) As Integer
        ' Looks the name up in NewDKCacheDictionary; an unknown name or any exception returns -1,
        ' otherwise the result of the overload that takes the object and the dictionary is
        ' returned unchanged.
        Try

            Dim tmpfound As clsDataKonfig = Nothing
            If NewDKCacheDictionary.TryGetValue(sName, tmpfound) Then
                Return DBWDKSetProperty(tmpfound, ChangeDict)
            Else
                Return -1
            End If
        Catch ex As Exception
            LogError(ex, True)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Changes the dk found by name based on the given changevalues
    ''' </summary>
    <DBWFunction("DBWDKSetProperty", CodeSample:="Dim result as Integer = SI.DBWDKSetProperty(dkname, changeobjname, changevalue)", Description:="Changes the dk found by name based on the given changevalues")>
    Public Function DBWDKSetProperty(ByRef sName As String, ByRef ChangeObjName As clsDataKonfig.enumDKProperties, ByRef ChangeObjValue As Object) As Integer
        Try
            ' Wraps the single property/value pair in a one-entry dictionary so that the name
            ' lookup and the change logic stay in the dictionary overload.
            Return DBWDKSetProperty(sName, New Dictionary(Of clsDataKonfig.enumDKProperties, Object) From {{ChangeObjName, ChangeObjValue}})
        Catch ex As Exception
            LogError(ex, True)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Changes the dkobj based on the given changevalues
    ''' </summary>
    <DBWFunction("DBWDKSetProperty", CodeSample:="Dim result as Integer = SI.DBWDKSetProperty(dkname, changeobjname, changevalue)", Description:="Changes the dkobj based on the given changevalues")>
    Public Function DBWDKSetProperty(ByRef dkobj As clsDataKonfig, ByRef ChangeObjName As clsDataKonfig.enumDKProperties, ByRef ChangeObjValue As Object) As Integer
        Try
            ' Builds a one-entry dictionary from the pair and hands the object straight to the
            ' dictionary overload, skipping the name lookup.
            Return Me.DBWDKSetProperty(dkobj, New Dictionary(Of clsDataKonfig.enumDKProperties, Object) From {{ChangeObjName, ChangeObjValue}})
        Catch ex As Exception
            LogError(ex, True)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Lists the public methods of clsCacheBase that carry DBWFunctionAttribute, each paired with
    ''' its attribute; DBWFunctionType.none means no type filter.
    ''' </summary>
    Public Shared Function DBWGetAllDBWInfos(Optional searchByDBWType As DBWFunctionType = DBWFunctionType.none) As List(Of (MemberInfo, DBWFunctionAttribute))
        ' GetMethods without flags returns public instance and shared methods, so private or
        ' protected methods never appear even if tagged.
        Dim methods As MethodInfo() = GetType(clsCacheBase).GetMethods()
        Dim filtered As IEnumerable(Of MethodInfo) = methods.Where(Function(x) x.GetCustomAttribute(Of DBWFunctionAttribute)() IsNot Nothing)
        ' The type filter is applied only when a type other than none is requested; each overload
        ' of DBWDKSetProperty is a separate MethodInfo and can appear more than once.
        If searchByDBWType <> DBWFunctionType.none Then filtered = filtered.Where(Function(x) x.GetCustomAttribute(Of DBWFunctionAttribute)().DBWType = searchByDBWType)
        Return filtered.Select(Of (MemberInfo, DBWFunctionAttribute))(Function(x) (x, x.GetCustomAttribute(Of DBWFunctionAttribute)())).ToList
    End Function

#End Region

#Region "Compiler"

    ''' <summary>
    ''' Saves the last compiled temporary macro code to display in case of error.
    ''' </summary>
    Public Property LastCompiledMacroCode As String
        Get
            ' Holds the full text last compiled, kept so a runtime error can be traced back to a
            ' source line.
            Return Me._LastCompiledMacroCode
        End Get
        Set(value As String)
            ' The setter also rebuilds LastCompiledMacroCodeLines, so code text and line list stay
            ' in step.
            Me._LastCompiledMacroCode = value
            ' The old list is cleared before anything else, so blank code leaves an empty list;
            ' non-blank code then replaces it with a new list object, and a reference taken
            ' earlier keeps pointing at the cleared old list.
            Me._LastCompiledMacroCodeLines.Clear()
            If String.IsNullOrWhiteSpace(value) Then Return
            ' One entry per source line, so entry N-1 holds line N; this is the 1-based-to-0-based
            ' mapping GetEnhancedMacroErrorLog uses.
            Me._LastCompiledMacroCodeLines = Me._LastCompiledMacroCode.Split({Environment.NewLine, vbCrLf, vbLf, vbCrLf}, StringSplitOptions.None).ToList
        End Set
    End Property


    ''' <summary>
    ''' Saves the last compiled temporary macro code to display in case of error.
    ''' </summary>
    Public ReadOnly Property LastCompiledMacroCodeLines As Generic.List(Of String)
        Get
            ' Returns the live list, not a copy, so callers see it emptied whenever
            ' LastCompiledMacroCode is set again.
            Return Me._LastCompiledMacroCodeLines
        End Get
    End Property


#End Region

#Region "Config Items"

    ''' <summary>
    ''' Modbus Master aktiv?
    ''' </summary>
    Public Property ConfigNModBusMaster_aktiv As Integer

    ''' <summary>
    ''' Modbus Slave aktiv?
    ''' </summary>
    Public Property ConfigNModBusSlave_aktiv As Integer

    ''' <summary>
    ''' SNMP Manager aktiv?
    ''' </summary>
    Public Property ConfigSNMPManager_active As Integer

    ''' <summary>
    ''' OPC Client aktiv?
    ''' </summary>
    Public Property ConfigOPCClient_Active As Integer

    ''' <summary>
    ''' These UDP read/write settings are plain auto-properties and raise no change notification,
    ''' unlike most properties in the Properties region.
    ''' </summary>
    Public Property ConfigUDPCMIRead_aktiv As Integer

    Public Property ConfigUDPCMIRead_port As Integer

    Public Property ConfigUDPCMIWrite_aktiv As Integer

    Public Property ConfigUDPCMIWrite_port As Integer

    Public Property ConfigUDPCMIWrite_ResendIntervalSeconds As Integer

#End Region

#Region "CleanUp"
    ''' <summary>
    ''' Empties cached state in place rather than replacing the collections, so bindings held on the
    ''' existing collection objects stay valid.
    ''' </summary>
    Public Sub Cleanup()
        ' Only public instance properties that are both readable and writable are considered; a
        ' collection exposed through a read-only property is not cleared here.
        For Each prop In Me.GetType().GetProperties(BindingFlags.Instance Or BindingFlags.Public)
            If Not prop.CanRead OrElse Not prop.CanWrite Then
                Continue For
            End If

            Dim propType = prop.PropertyType
            ' Matches ObservableCollection of any element type by comparing the open generic
            ' definition.
            If propType.IsGenericType AndAlso propType.GetGenericTypeDefinition() = GetType(ObservableCollection(Of )) Then
                Dim list = prop.GetValue(Me)
                If list IsNot Nothing Then
                    Dim clearMethod As MethodInfo = propType.GetMethod("Clear")
                    ' Clear is called through reflection because the element type is not known at
                    ' compile time; on an ObservableCollection this raises a reset notification to
                    ' listeners.
                    clearMethod.Invoke(list, Nothing)
                End If
            End If
        Next

        ' The two name dictionaries are cleared explicitly because the reflection loop reaches
        ' only ObservableCollection properties.
        NewDKCacheDictionary.Clear()
        NewDKCacheDictionaryX.Clear()
    End Sub


#End Region

#Region "Properties"

    ''' <summary>
    ''' Plain wrapper around _udplisten with no change notification.
    ''' </summary>
    Public Property udplisten() As String
        Get
            Return _udplisten
        End Get
        Set(ByVal Value As String)
            _udplisten = Value
        End Set
    End Property

    ''' <summary>
    ''' This and most properties below store into a backing field and then raise PropertyChanged
    ''' with the property name, so bound views refresh.
    ''' </summary>
    Public Property LabelColor As String
        Get
            Return Me.m_LabelColor
        End Get
        Set(value As String)
            Me.m_LabelColor = value
            OnPropertyChanged("LabelColor")
        End Set
    End Property

    Public Property WetterInterval As String
        Get
            Return Me.m_WetterInterval
        End Get
        Set(value As String)
            Me.m_WetterInterval = value
            OnPropertyChanged("WetterInterval")
        End Set
    End Property

    Public Property fehlerprot As Boolean
        Get
            Return Me.m_fehlerprot
        End Get
        Set(value As Boolean)
            Me.m_fehlerprot = value
            OnPropertyChanged("fehlerprot")
        End Set
    End Property

    Public Property vpl_visualisation As String
        Get
            Return Me.m_vpl_visualisation
        End Get
        Set(value As String)
            Me.m_vpl_visualisation = value
            OnPropertyChanged("vpl_visualisation")
        End Set
    End Property

    Public Property WetterSammeln As String
        Get
            Return Me.m_WetterSammeln
        End Get
        Set(value As String)
            Me.m_WetterSammeln = value
            OnPropertyChanged("WetterSammeln")
        End Set
    End Property


    Public Property SMSUser As String
        Get
            Return Me.m_SMSUser
        End Get
        Set(value As String)
            Me.m_SMSUser = value
            OnPropertyChanged("SMSUser")
        End Set
    End Property

    ''' <summary>
    ''' A Long, unlike the string-typed interval settings around it.
    ''' </summary>
    Public Property SystemUsageCPUUsageInterval As Long
        Get
            Return Me.m_SystemUsageCPUUsageInterval
        End Get
        Set(value As Long)
            Me.m_SystemUsageCPUUsageInterval = value
            OnPropertyChanged("SystemUsageCPUUsageInterval")
        End Set
    End Property

    Public Property SMSPwd As String
        Get
            Return Me.m_SMSPwd
        End Get
        Set(value As String)
            Me.m_SMSPwd = value
            OnPropertyChanged("SMSPwd")
        End Set
    End Property

    Public Property SMSCustID As String
        Get
            Return Me.m_SMSCustID
        End Get
        Set(value As String)
            Me.m_SMSCustID = value
            OnPropertyChanged("SMSCustID")
        End Set
    End Property

    Public Property email_host As String
        Get
            Return Me.m_email_host
        End Get
        Set(value As String)
            Me.m_email_host = value
            OnPropertyChanged("email_host")
        End Set
    End Property

    Public Property email_user As String
        Get
            Return Me.m_email_user
        End Get
        Set(value As String)
            Me.m_email_user = value
            OnPropertyChanged("email_user")
        End Set
    End Property

    Public Property email_pass As String
        Get
            Return Me.m_email_pass
        End Get
        Set(value As String)
            Me.m_email_pass = value
            OnPropertyChanged("email_pass")
        End Set
    End Property

    Public Property email_box As String
        Get
            Return Me.m_email_box
        End Get
        Set(value As String)
            Me.m_email_box = value
            OnPropertyChanged("email_box")
        End Set
    End Property

    Public Property email_port As String
        Get
            Return Me.m_email_port
        End Get
        Set(value As String)
            Me.m_email_port = value
            OnPropertyChanged("email_port")
        End Set
    End Property

    Public Property email_ssl As String
        Get
            Return Me.m_email_ssl
        End Get
        Set(value As String)
            Me.m_email_ssl = value
            OnPropertyChanged("email_ssl")
        End Set
    End Property

    Public Property TDB As String
        Get
            Return Me.m_TDB
        End Get
        Set(value As String)
            Me.m_TDB = value
            OnPropertyChanged("TDB")
        End Set
    End Property

    Public Property CachedIPs As String
        Get
            Return Me.m_CachedIPs
        End Get
        Set(ByVal Value As String)
            Me.m_CachedIPs = Value
            OnPropertyChanged("CachedIPs")
        End Set
    End Property

    ''' <summary>
    ''' Raises PropertyChanged with "_InstName", the exact property name including the underscore,
    ''' so bindings must use that name.
    ''' </summary>
    Public Property _InstName As String
        Get
            Return Me.m_InstName
        End Get
        Set(value As String)
            Me.m_InstName = value
            OnPropertyChanged("_InstName")
        End Set
    End Property

    Public Property AllgMacro As String
        Get
            Return Me.m_AllgMacro
        End Get
        Set(value As String)
            Me.m_AllgMacro = value
            OnPropertyChanged("AllgMacro")
        End Set
    End Property

    ''' <summary>
    ''' No change notification is raised, so bound views do not refresh when TargetDB changes.
    ''' </summary>
    Public Property TargetDB As String
        Get
            Return Me.m_TargetDB
        End Get
        Set(value As String)
            Me.m_TargetDB = value
        End Set
    End Property


    Public Property dbstack_GroupData As Boolean
        Get
            Return Me.m_dbstack_GroupData
        End Get
        Set(value As Boolean)
            Me.m_dbstack_GroupData = value
            OnPropertyChanged("dbstack_GroupData")
        End Set
    End Property

    Public Property dbstack_WaitingForCancelDelayMS As Integer
        Get
            Return Me.m_dbstack_WaitingForCancelDelayMS
        End Get
        Set(value As Integer)
            Me.m_dbstack_WaitingForCancelDelayMS = value
            OnPropertyChanged("dbstack_WaitingForCancelDelayMS")
        End Set
    End Property

    Public Property dbstack_ConsumeLoopDelayMS As Integer
        Get
            Return Me.m_dbstack_ConsumeLoopDelayMS
        End Get
        Set(value As Integer)
            Me.m_dbstack_ConsumeLoopDelayMS = value
            OnPropertyChanged("dbstack_ConsumeLoopDelayMS")
        End Set
    End Property


    ''' <summary>
    ''' Stores to _dbstack_UseExecuteBlocks without notification, unlike the other dbstack settings.
    ''' </summary>
    Public Property dbstack_UseExecuteBlocks As Boolean
        Get
            Return _dbstack_UseExecuteBlocks
        End Get
        Set(value As Boolean)
            _dbstack_UseExecuteBlocks = value
        End Set
    End Property


#End Region

#Region "Serializer, GetEnhancedMacroErrorLog, GetLineOfException"

    ''' <summary>
    ''' Returns XML for any value the XmlSerializer can handle; Nothing and any serialization error
    ''' both give an empty string, so callers cannot tell the two apart.
    ''' </summary>
    Public Function Serialize(Of T)(ByVal value As T) As String
        'https://stackoverflow.com/a/9762014
        ' Contracts that this method doesn't return 
        ' null (Nothing in Visual Basic).
        Dim returnValue As String = ""

        ' If the value is null, return empty string.
        If value Is Nothing Then
            Return String.Empty
        End If

        Try
            ' A new serializer is built for each call, keyed on the compile-time type T and not on
            ' the runtime type of value.
            Dim x = New XmlSerializer(GetType(T))

            Dim writer As StringWriter = New StringWriter()
            ' Writing through XmlWriter over a StringWriter produces an XML declaration that names
            ' UTF-16, the StringWriter's encoding.
            Using xmlWriter = System.Xml.XmlWriter.Create(writer)
                x.Serialize(xmlWriter, value)
                x = Nothing
                Return writer.ToString()
            End Using
        Catch ex As Exception
            LogError(ex, True)
        End Try

        Return returnValue
    End Function

    ''' <summary>
    ''' Returns Default(T) (Nothing for reference types) when the text cannot be read as T; the
    ''' error is only logged.
    ''' </summary>
    Public Function Deserialize(Of T)(ByVal value As String) As T
        'https://stackoverflow.com/a/9762014
        Dim returnValue As T = Nothing

        Try
            Dim x = New XmlSerializer(GetType(T))

            ' The string is turned into a UTF-16 stream with a byte order mark, which XmlReader
            ' uses to detect the encoding, so declarations written by Serialize match.
            Using reader = XmlReader.Create(GenerateStreamFromString(value))

                returnValue = DirectCast(x.Deserialize(reader), T)
            End Using
            x = Nothing
        Catch ex As Exception
            LogError(ex, True)
        End Try

        Return returnValue
    End Function

    ''' <summary>
    ''' Returns a MemoryStream holding the string in UTF-16 with a leading byte order mark,
    ''' positioned at the start; the caller owns and must dispose the stream.
    ''' </summary>
    Public Function GenerateStreamFromString(ByVal s As String) As System.IO.Stream
        'https://stackoverflow.com/a/4171717
        Try
            Dim stream As New System.IO.MemoryStream()
            ' Encoding.Unicode is UTF-16 little-endian, and the StreamWriter writes its byte order
            ' mark ahead of the text.
            Dim writer As New System.IO.StreamWriter(stream, System.Text.Encoding.Unicode)
            writer.Write(s)
            ' Flush moves the buffered characters into the stream; without it the stream could be
            ' empty or cut short.
            writer.Flush()
            ' Rewinding lets a reader start at the first byte instead of at the end where writing
            ' stopped.
            stream.Position = 0
            ' The writer is dropped without disposal because disposing a StreamWriter also closes
            ' its stream, which is returned to the caller.
            writer = Nothing
            Return stream
        Catch ex As Exception
            LogError(ex, True)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds a one-line text naming the macro, its template, the failing line number and the
    ''' source line, so an error can be shown with the code that caused it.
    ''' </summary>
    Function GetEnhancedMacroErrorLog(ex As Exception, _macro As clsMacro) As String
        Dim msg As String = ""
        Try
            Dim errorLineNumber = GetLineOfException(ex)
            Dim errorCode = "No line found"
            ' Zero (no line info) and -999 (lookup failed) both keep "No line found"; a number
            ' past the end of the list throws, and that is caught below, leaving an empty message.
            If errorLineNumber > 0 Then
                errorCode = LastCompiledMacroCodeLines(errorLineNumber - 1)
            End If
            msg = $"Macro: '{_macro.sName}' MacroV: '{_macro.refMacroVorlage}' Error Line: '{errorLineNumber}' Error Code: '{errorCode}'"
        Catch ex2 As Exception
            'error from the errorhandling
            LogError(ex2, True)
        End Try
        Return msg
    End Function

    ''' <summary>
    ''' Returns the source line of the frame where the exception was thrown, 0 when the stack trace
    ''' has no file information, and -999 if the lookup itself fails.
    ''' </summary>
    Function GetLineOfException(ex As Exception) As Integer
        Try
            ' Passing True asks for file and line information, which only exists when debug
            ' symbols are available for the throwing code.
            Dim st As New StackTrace(ex, True)
            Dim sf As StackFrame = st.GetFrame(0)
            Dim line As Integer = sf.GetFileLineNumber
            Return line
        Catch ex2 As Exception
            Return -999
        End Try
    End Function

    ''' <summary>
    ''' Copies known settings from CachedXNSystem into the properties above by matching each entry's
    ''' BEZ case-insensitively; unknown names are ignored, and a later entry with the same name
    ''' overwrites an earlier one.
    ''' </summary>
    Public Sub FillXNSystemVariables()
        Try
            For Each item As clsXNSystem In CachedXNSystem
                ' A per-item Try lets one bad entry, such as one whose BEZ is Nothing, be logged
                ' while the rest are still applied.
                Try
                    Select Case item.BEZ.ToLower
                        Case "iname"
                            _InstName = item.WERTTEXT
                        Case "tdb"
                            TDB = item.WERTTEXT
                        Case "tudp"
                            CachedIPs = item.WERTTEXT
                        Case "wetter_istaktiv"
                            WetterSammeln = item.WERTTEXT
                        Case "wetter_interval"
                            WetterInterval = item.WERTTEXT
                        Case "sms_user"
                            SMSUser = item.WERTTEXT
                        Case "sms_custid"
                            SMSCustID = item.WERTTEXT
                        Case "sms_pwd"
                            SMSPwd = item.WERTTEXT
                        Case "fehlerprotokoll"
                            ' Boolean.TryParse accepts only "True" or "False" in any case; a value
                            ' such as "1" fails, and fehlerprot keeps its previous value.
                            Dim b As Boolean = Nothing
                            If Boolean.TryParse(item.WERTTEXT, b) Then fehlerprot = b
                        Case "vpl_visualisation"
                            vpl_visualisation = item.WERTTEXT
                        Case "macrocode"
                            AllgMacro = item.WERTTEXT
                    End Select
                Catch ex As Exception
                    LogError(ex, True)
                End Try
            Next
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

#End Region


End Class
