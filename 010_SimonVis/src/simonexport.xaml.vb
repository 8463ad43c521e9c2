' A WPF control that runs a server export when the user releases the left mouse button over it,
' and writes the returned files into a local folder. A named export (TargetExport set) always asks
' for a folder with a dialog. Otherwise a clsExport is built from the string dependency
' properties, using Pfad when it names an existing folder and asking only when it does not. The
' request runs on a background task through the cache's websocket sender, and the answer string is
' then split and base64-decoded into files by WriteExportDataToFile. Ctrl+click only shows the
' current settings in an info popup.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Input
Imports SiMon_Classes
Imports SiMon_Languages
Imports System.Text
Imports System.Windows.Forms
Imports System.Runtime.InteropServices

Public Class simonExport
    Inherits SimonControlBase

    Private m_TargetDataKonfig As String
    Private m_TargetExport As String
    Private m_SingleFile As String
    Private m_Von As String
    Private m_Bis As String
    Private m_Vorlage As String
    Private m_Dateityp As String
    Private m_Exporttyp As String
    Private m_Pfad As String
    Private m_Filename As String

    ''' <summary>
    ''' Every setting is registered as a String and is only read when an export starts. Numeric
    ''' settings such as SingleFile and Exporttyp stay text until GetPropertyExportItem converts
    ''' them.
    ''' </summary>
    Public Shared ReadOnly TargetDataKonfigProperty As DependencyProperty =
    DependencyProperty.Register(NameOf(TargetDataKonfig), GetType(String), GetType(simonExport), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf TargetDataKonfigChanged))

    Public Shared ReadOnly TargetExportProperty As DependencyProperty =
    DependencyProperty.Register(NameOf(TargetExport), GetType(String), GetType(simonExport), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf TargetExportChanged))

    ''' <summary>
    ''' The default "1" becomes 1 through CLng in GetPropertyExportItem.
    ''' </summary>
    Public Shared ReadOnly SingleFileProperty As DependencyProperty =
    DependencyProperty.Register(NameOf(SingleFile), GetType(String), GetType(simonExport), New FrameworkPropertyMetadata("1", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf SingleFileChanged))

    Public Shared ReadOnly VonProperty As DependencyProperty =
    DependencyProperty.Register(NameOf(Von), GetType(String), GetType(simonExport), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf VonChanged))

    Public Shared ReadOnly BisProperty As DependencyProperty =
    DependencyProperty.Register(NameOf(Bis), GetType(String), GetType(simonExport), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf BisChanged))

    Public Shared ReadOnly VorlageProperty As DependencyProperty =
    DependencyProperty.Register(NameOf(Vorlage), GetType(String), GetType(simonExport), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf VorlageChanged))

    ''' <summary>
    ''' The default "csv" is passed to clsExport.DateiTyp unchanged.
    ''' </summary>
    Public Shared ReadOnly DateitypProperty As DependencyProperty =
    DependencyProperty.Register(NameOf(Dateityp), GetType(String), GetType(simonExport), New FrameworkPropertyMetadata("csv", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf DateitypChanged))

    ''' <summary>
    ''' The default "1" becomes 1 through CInt in GetPropertyExportItem.
    ''' </summary>
    Public Shared ReadOnly ExporttypProperty As DependencyProperty =
    DependencyProperty.Register(NameOf(Exporttyp), GetType(String), GetType(simonExport), New FrameworkPropertyMetadata("1", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf ExporttypChanged))

    Public Shared ReadOnly PfadProperty As DependencyProperty =
    DependencyProperty.Register(NameOf(Pfad), GetType(String), GetType(simonExport), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf PfadChanged))

    Public Shared ReadOnly FilenameProperty As DependencyProperty =
    DependencyProperty.Register(NameOf(Filename), GetType(String), GetType(simonExport), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf FilenameChanged))

    ''' <summary>Config der der Export entnommen werden soll</summary>
    Public Property TargetDataKonfig() As String
        Get
            Return DirectCast(GetValue(TargetDataKonfigProperty), String)
        End Get
        Set(ByVal Value As String)
            SetValue(TargetDataKonfigProperty, Value)
        End Set
    End Property
    Private Shared Sub TargetDataKonfigChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>Export-Config</summary>
    Public Property TargetExport() As String
        Get
            Return DirectCast(GetValue(TargetExportProperty), String)
        End Get
        Set(ByVal Value As String)
            SetValue(TargetExportProperty, Value)
        End Set
    End Property
    Private Shared Sub TargetExportChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>EIn File oder viele</summary>
    Public Property SingleFile() As String
        Get
            Return DirectCast(GetValue(SingleFileProperty), String)
        End Get
        Set(ByVal Value As String)
            SetValue(SingleFileProperty, Value)
        End Set
    End Property
    Private Shared Sub SingleFileChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>Start-Zeitpunkt</summary>
    Public Property Von() As String
        Get
            Return DirectCast(GetValue(VonProperty), String)
        End Get
        Set(ByVal Value As String)
            SetValue(VonProperty, Value)
        End Set
    End Property
    Private Shared Sub VonChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>Enddzeitpunkt</summary>
    Public Property Bis() As String
        Get
            Return DirectCast(GetValue(BisProperty), String)
        End Get
        Set(ByVal Value As String)
            SetValue(BisProperty, Value)
        End Set
    End Property
    Private Shared Sub BisChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>Name der Vorlage</summary>
    Public Property Vorlage() As String
        Get
            Return DirectCast(GetValue(VorlageProperty), String)
        End Get
        Set(ByVal Value As String)
            SetValue(VorlageProperty, Value)
        End Set
    End Property
    Private Shared Sub VorlageChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>csv oder xls(x)</summary>
    Public Property Dateityp() As String
        Get
            Return DirectCast(GetValue(DateitypProperty), String)
        End Get
        Set(ByVal Value As String)
            SetValue(DateitypProperty, Value)
        End Set
    End Property
    Private Shared Sub DateitypChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>Typ des Exportes (beinaltet auch welche Daten exportiert werden)</summary>
    Public Property Exporttyp() As String
        Get
            Return DirectCast(GetValue(ExporttypProperty), String)
        End Get
        Set(ByVal Value As String)
            SetValue(ExporttypProperty, Value)
        End Set
    End Property
    Private Shared Sub ExporttypChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>An diese Stelle wird exportiert</summary>
    Public Property Pfad() As String
        Get
            Return DirectCast(GetValue(PfadProperty), String)
        End Get
        Set(ByVal Value As String)
            SetValue(PfadProperty, Value)
        End Set
    End Property
    Private Shared Sub PfadChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>Name des Files</summary>
    Public Property Filename() As String
        Get
            Return DirectCast(GetValue(FilenameProperty), String)
        End Get
        Set(ByVal Value As String)
            SetValue(FilenameProperty, Value)
        End Set
    End Property
    Private Shared Sub FilenameChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one text block with one line per '|'-separated configuration name, followed by the
    ''' from/to labels and the SingleFile value. The block is shown at the cursor position.
    ''' </summary>
    Private Sub ShowInformationInToolTipWindow()
        Try
            Dim builder As New StringBuilder
            ' Unlike the split in GetPropertyExportItem, empty segments are kept here, so "A||B"
            ' shows an empty DataKonfig line between A and B.
            Dim Konfigs = TargetDataKonfig.Split("|")
            For Each item In Konfigs
                builder.Append("DataKonfig: ").AppendLine(item)
            Next

            builder.Append(SiMon_Languages.Resources.from).AppendLine(Von)
            builder.Append(SiMon_Languages.Resources.[to]).AppendLine(Bis)
            builder.Append("SingleFile: ").AppendLine(SingleFile)

            ' Mouse.GetPosition is relative to this control, so it is converted to screen
            ' coordinates for the popup.
            Dim v = PointToScreen(Mouse.GetPosition(Me))
            ShowSimonInfoWithText(builder.ToString, v)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing when neither Pfad nor the folder dialog yields an existing directory;
    ''' DoExportByProperties then stops without requesting anything. For example, an empty Pfad
    ''' opens the dialog, and cancelling it returns Nothing.
    ''' </summary>
    Private Function GetPropertyExportItem() As clsExport
        Dim exportItem As New clsExport()

        Dim pfadString = Pfad

        If IsValidExportPath(pfadString) = False Then
            pfadString = AskForExportPath()

            If IsValidExportPath(pfadString) = False Then
                Return Nothing
            End If
        End If

        exportItem.pfad = pfadString
        exportItem.bis = Bis
        exportItem.von = Von

        exportItem.Vorlage = Vorlage
        ' CLng and CInt throw on non-numeric text such as "x"; the exception reaches the Catch in
        ' DoExportByProperties and is logged, and no request is sent.
        exportItem.singleFile = CLng(SingleFile)
        exportItem.DateiTyp = Dateityp
        exportItem.Typ = CInt(Exporttyp)

        exportItem.filename = Filename


        ' RemoveEmptyEntries drops blank segments, so "A||B|" yields exactly two configurations, A
        ' and B. Each carries only its name, with ID 0 and an empty refExport.
        Dim Konfigs = TargetDataKonfig.Split({"|"}, StringSplitOptions.RemoveEmptyEntries)
        exportItem.TargetDataKonfigs = New ObjectModel.ObservableCollection(Of clsExportDataKonfigs)

        For Each item In Konfigs
            exportItem.TargetDataKonfigs.Add(New clsExportDataKonfigs With {.ID = 0, .refExport = "", .sName = item})
        Next


        Return exportItem
    End Function

    ''' <summary>
    ''' False for Nothing, blank text, or a path that is not an existing directory, including a path
    ''' to an existing file.
    ''' </summary>
    Private Shared Function IsValidExportPath(exportPath As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(exportPath) AndAlso IO.Directory.Exists(exportPath)
    End Function

    ''' <summary>
    ''' Returns Nothing when the dialog is closed with anything other than OK, and IsValidExportPath
    ''' rejects that value.
    ''' </summary>
    Private Shared Function AskForExportPath() As String
        Dim dialog As FolderBrowserDialog = New FolderBrowserDialog()
        Dim result As DialogResult = dialog.ShowDialog()

        If result = System.Windows.Forms.DialogResult.OK Then
            Return dialog.SelectedPath
        End If

        Return Nothing
    End Function

    Private Shared Function GetExportFilePath(exportFilePath As String, fileName As String) As String
        ' Rejects names with invalid characters or any directory part, so the combined path stays
        ' directly inside exportFilePath. This matters because the extension part of the name
        ' comes from the server answer.
        If fileName.IndexOfAny(IO.Path.GetInvalidFileNameChars()) >= 0 OrElse IO.Path.GetFileName(fileName) <> fileName Then
            Throw New IO.IOException($"Invalid export file name: {fileName}")
        End If
        Return IO.Path.Combine(exportFilePath, fileName)
    End Function

    ''' <summary>
    ''' Expects the answer as base64 segments joined by "|simonsplit|", with the file extension as
    ''' the last segment. Blank answers and the literal "nothing" write no file. Any decoding or
    ''' write error is logged, and files already written stay on disk.
    ''' </summary>
    Private Sub WriteExportDataToFile(exportData As String, exportFilePath As String)
        If String.IsNullOrWhiteSpace(exportData) Then
            Exit Sub
        End If

        If exportData.Equals("nothing") Then
            Exit Sub
        End If


        Try
            ' Taken once so that every file from one answer shares the same tick prefix.
            Dim expTime = Date.Now.Ticks.ToString()
            Dim splits = exportData.Split({"|simonsplit|"}, StringSplitOptions.RemoveEmptyEntries)

            ' More than two segments means several files. For example,
            ' "p0|simonsplit|p1|simonsplit|csv" writes "<ticks>_0.csv" and "<ticks>_1.csv", and
            ' the last segment is only used as the extension.
            If splits.Length > 2 Then
                For splitIndex = 0 To splits.Length - 2
                    Dim expSplit = splits(splitIndex)
                    Dim fileLength = splits(splits.Length - 1)

                    Dim byRepData() = System.Convert.FromBase64String(expSplit)
                    Dim fileName = $"{expTime}_{splitIndex}.{fileLength}"
                    Dim filePath = GetExportFilePath(exportFilePath, fileName)
                    System.IO.File.WriteAllBytes(filePath, byRepData)
                Next
            Else

                ' Exactly two segments produce a single file named "<ticks>.<extension>". With
                ' only one segment, splits(1) throws and the Catch logs it, so no file is written.
                Dim byRepData() = System.Convert.FromBase64String(splits(0))
                Dim fileName = $"{Date.Now.Ticks}.{splits(1)}"
                Dim filePath = GetExportFilePath(exportFilePath, fileName)
                System.IO.File.WriteAllBytes(filePath, byRepData)

            End If


        Catch ex As Exception
            Logging.LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' This is an Async Sub event handler, so the Try/Catch is what keeps export failures from
    ''' escaping to the dispatcher. A held Ctrl key shows the info popup instead of exporting.
    ''' </summary>
    Private Async Sub userControl_MouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles userControl.MouseLeftButtonUp
        Try
            If Keyboard.IsKeyDown(Key.LeftCtrl) Or Keyboard.IsKeyDown(Key.RightCtrl) Then
                ShowInformationInToolTipWindow()
                Exit Sub
            End If

            ' A non-empty TargetExport takes priority, and the property-based settings are then
            ' ignored.
            If String.IsNullOrEmpty(TargetExport) = False Then
                Await DoExportByExportName(TargetExport)
            Else
                Await DoExportByProperties()
            End If

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Pfad is ignored here, and the user is always asked for a folder; cancelling or picking an
    ''' invalid path ends without a request. The blocking request runs on the thread pool with no
    ''' cancellation, so the UI stays responsive while waiting. Execution then resumes on the UI
    ''' context to write the files.
    ''' </summary>
    Private Async Function DoExportByExportName(exportName As String) As Task
        Try
            Dim pfadString = AskForExportPath()

            If IsValidExportPath(pfadString) = True Then
                Dim cache = CacheInstance
                Dim websocketSender = cache.WebsocketSender
                ' The chosen folder is sent along with the export name, and the same folder
                ' receives the decoded files.
                Dim exportData = Await System.Threading.Tasks.Task.Run(Function() websocketSender.RequestExportByNameAndWaitForAnswer(exportName, pfadString, CancellationToken.None, 60))
                WriteExportDataToFile(exportData, pfadString)
            End If

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Uses the folder validated inside GetPropertyExportItem. A Nothing result there, from a
    ''' cancelled dialog or invalid folder, ends silently.
    ''' </summary>
    Private Async Function DoExportByProperties() As Task
        Try
            Dim targetExportItem = GetPropertyExportItem()
            If targetExportItem Is Nothing Then
                Exit Function
            End If

            Dim exportPath = targetExportItem.pfad
            Dim cache = CacheInstance
            Dim websocketSender = cache.WebsocketSender
            ' As with the named export, the blocking call is moved off the UI thread, and the
            ' answer is written to the same exportPath that was sent with the request.
            Dim exportData = Await System.Threading.Tasks.Task.Run(Function() websocketSender.RequestExportAndWaitForAnswer(targetExportItem, exportPath, CancellationToken.None, 60))
            WriteExportDataToFile(exportData, exportPath)

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Function

End Class
