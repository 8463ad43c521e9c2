Imports Newtonsoft.Json
Imports SQLite

Public Class HostStartupSettings

  ''' <summary>
  ''' SQLite assigns ID on insert. It is left out of JSON, XML and the printed summary.
  ''' </summary>
  <PrintSettings(True), PrimaryKey, AutoIncrement, JsonIgnore, System.Xml.Serialization.XmlIgnore>
  Public Property ID As Integer
  ''' <summary>
  ''' As a Long, a value of 0 is still printed as "Debug: 0", unlike a False boolean.
  ''' </summary>
  <PrintSettings(PrintExpression:="Debug")>
  Public Property GlobalDebugMode As Long

  Public Property DebugIdentifier As String = String.Empty
  ''' <summary>
  ''' Neither stored in SQLite nor serialized, but printed through ToString when set.
  ''' </summary>
  <JsonIgnore, System.Xml.Serialization.XmlIgnore, Ignore>
  Public Property HostVersion As Version
  Public Property WebIP As String = String.Empty
  Public Property WebPort As String = String.Empty

  Public Property BindingIPs As String = String.Empty
  Public Property DBCleaner As String = String.Empty

  ''' <summary>
  ''' LocalIni is left out of the summary even when True.
  ''' </summary>
  <PrintSettings(True)>
  Public Property LocalIni As Boolean
  Public Property Silent As Boolean
  Public Property NoHistory As Boolean
  Public Property CallVS As Boolean
  Public Property IgnoreDBMismatch As Boolean

  <PrintSettings(True)>
  Public Property EnableLoggingCallbacks As Boolean
  ''' <summary>
  ''' The host runs inside a container
  ''' </summary>
  ''' <remarks>This has effects on the handling of the log files</remarks>
  Public Property IsContainerStart As Boolean
  ''' <summary>
  ''' The host was started with a reserved network.
  ''' This allows the container to communicate with the outside world and, e. g., the HAV
  ''' </summary>
  Public Property UsesHostNetwork As Boolean
  ''' <summary>
  ''' The instance is to simulate
  ''' </summary>
  Public Property IsSimulation As Boolean

  ''' <summary>
  ''' A new instance requires authentication until this is cleared.
  ''' </summary>
  Public Property RequireAuthentication As Boolean = True
  Public Property DenyHostModules As Boolean

  Public Property OverwriteRouterSettings As Boolean

  Public Property IsRouterActive As Boolean = False
  Public Property RouterNetworkName As String = ""
  Public Property RouterIP As String = String.Empty
  Public Property RouterPort As Integer = -1
  Public Property AllowedRouterNetworks As String = ""
  Public Property AllowedCrossNetworks As String = ""


End Class
