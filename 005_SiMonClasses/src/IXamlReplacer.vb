''' <summary>
''' Contract for expanding tags in XAML strings, such as user, data configuration, version,
''' platform, designer and replace tags. It offers one method per tag kind plus aggregate ReplaceAll
''' calls. Data and schemas come from the provider properties, and errors collect in a list that
''' callers read and clear.
''' </summary>
Public Interface IXamlReplacer
    Function ReplaceAll(inputS As String, isCacheable As Integer, Optional replaceTagArray() As String = Nothing) As ReplaceResult
    ''' <summary>
    ''' Lazy variants sit beside the eager ones, both for the aggregate call and for the data
    ''' configuration steps.
    ''' </summary>
    Function ReplaceAllLazy(inputS As String, isCacheable As Integer, Optional replaceTagArray() As String = Nothing) As ReplaceResult

    Function GetErrorMessages() As List(Of String)
    Sub ClearErrorMessages()
    Function ReplaceUserTag(inputS As String) As String
    Function ReplaceSimonDKs(inputS As String) As String
    Function ReplaceSimonDKsLazy(inputS As String) As String
    Function ReplaceSDKs(inputS As String) As String
    Function ReplaceSDKsLazy(inputS As String) As String
    Function ReplaceVersionTags(inputS As String, currentVersion As Version) As String
    Function ReplacePlatformTags(inputS As String, platformTag As String) As String
    Function ReplaceDesignerBindings(inputS As String, Optional useFallbackValue As Boolean = False) As String
    Function ReplaceDesignerValues(inputS As String, Optional useDesignerValue As Boolean = False) As String
    Function ReplaceReplaceTags(inputS As String, replaceTagArray() As String) As String

    Property Settings As XamlReplacerSettings
    Property DatakonfigProvider As IDatakonfigProvider
    Property SchemaProvider As XamlSchemaProvider

    ''' <summary>
    ''' Paired with RestoreCurrentVersion, which sets the version back afterwards.
    ''' </summary>
    Sub SetCurrentVersion(currentVersion As Version)
    Sub RestoreCurrentVersion()


End Interface

''' <summary>
''' These delegates take the database object ByRef, so the callee can replace or clear the caller's
''' own reference.
''' </summary>
Public Delegate Sub DelegateReleaseDBConnection(ByRef someConnection As IDbConnection)
Public Delegate Sub DelegateReleaseDBCommand(ByRef someCommand As IDbCommand)
Public Delegate Sub DelegateReleaseDBDataReader(ByRef someReader As IDataReader)
