' Exports a diagram's recorded series to a semicolon-separated CSV file through a WPF options
' panel. The directory, file name and timestamp settings each rebuild a preview path whenever they
' change. The export button first validates the real target path on the UI thread. It then fetches
' per-series data from the cache's diagram data storage on a background task, merges all series
' into one table keyed by the union of their timestamps, and writes the file. The busy indicator
' is raised before the background work and cleared in Finally, and export failures are logged
' rather than rethrown.
Imports System.IO
Imports System.Text
Imports System.Windows
Imports SiMon_Classes
Imports SiMon_ValueViewer.Library


Public Class simonDiagramDataExport : Inherits OptionBase

#Region "Fields"

    ''' <summary>
    ''' Set once in the constructor and used only to reach DiagramDataStorage when the export runs.
    ''' </summary>
    Private ReadOnly _Cache As clsCache
    Private _Diagram As simonDiagramm2
    Private _ExportDirectory As String
    Private _ExportFileName As String
    Private _ResultingFilePath As String
    ''' <summary>
    ''' On by default, so both the preview path and the written file get a yyyyMMdd_HHmmss prefix
    ''' unless the user clears it.
    ''' </summary>
    Private _AppendTimestamp As Boolean = True
    Private _OverwriteIfExists As Boolean = True
    ''' <summary>
    ''' When true, a series with no value at a row's timestamp repeats its last earlier value
    ''' instead of leaving the cell empty.
    ''' </summary>
    Private _FillMissingValues As Boolean
    Private _OnlyExportVisibleItems As Boolean = True

#End Region ' Fields

#Region "Properties"

    Public Property Diagram As simonDiagramm2
        Get
            Return _Diagram
        End Get
        Set
            _Diagram = Value
            RaisePropertyChanged(NameOf(Diagram))
        End Set
    End Property

    Public Property ExportDirectory As String
        Get
            Return _ExportDirectory
        End Get
        Set
            _ExportDirectory = Value
            RaisePropertyChanged(NameOf(ExportDirectory))
            ' The path preview is rebuilt only by the three settings that shape it (directory,
            ' file name, timestamp flag); the other options do not change it.
            UpdateResultingPath()
        End Set
    End Property

    Public Property ExportFileName As String
        Get
            Return _ExportFileName
        End Get
        Set
            _ExportFileName = Value
            RaisePropertyChanged(NameOf(ExportFileName))
            UpdateResultingPath()
        End Set
    End Property

    ''' <summary>
    ''' This is only a preview: GetValidExportFilepath rebuilds the path with a fresh timestamp, so
    ''' the written name can differ from the shown one.
    ''' </summary>
    Public Property ResultingFilePath As String
        Get
            Return _ResultingFilePath
        End Get
        Set
            _ResultingFilePath = Value
            RaisePropertyChanged(NameOf(ResultingFilePath))
        End Set
    End Property

    Public Property AppendTimestamp As Boolean
        Get
            Return _AppendTimestamp
        End Get
        Set
            _AppendTimestamp = Value
            RaisePropertyChanged(NameOf(AppendTimestamp))
            UpdateResultingPath()
        End Set
    End Property

    Public Property OverwriteIfExists As Boolean
        Get
            Return _OverwriteIfExists
        End Get
        Set
            _OverwriteIfExists = Value
            RaisePropertyChanged(NameOf(OverwriteIfExists))
        End Set
    End Property

    Public Property FillMissingValues As Boolean
        Get
            Return _FillMissingValues
        End Get
        Set
            _FillMissingValues = Value
            RaisePropertyChanged(NameOf(FillMissingValues))
        End Set
    End Property

    Public Property OnlyExportVisibleItems As Boolean
        Get
            Return _OnlyExportVisibleItems
        End Get
        Set
            _OnlyExportVisibleItems = Value
            RaisePropertyChanged(NameOf(OnlyExportVisibleItems))
        End Set
    End Property

    ''' <summary>
    ''' Konstruktor des simonDiagramDataExport-Klasse
    ''' </summary>
    ''' <param name="diagram"></param>
    Sub New(diagram As simonDiagramm2, cache As clsCache)

        InitializeComponent()

        ' The cache is stored before Diagram is set, so it is already available when setting
        ' Diagram raises its change notification.
        _Cache = cache
        Me.Diagram = diagram

        ' Without a diagram file name, ExportFileName stays Nothing; the preview treats that as
        ' empty, but export validation rejects it until the user types a name.
        If Not String.IsNullOrWhiteSpace(diagram.Filename) Then
            ExportFileName = diagram.Filename
        End If

    End Sub

#End Region ' Properties



    ''' <summary>
    ''' Creates a string containing the passed items
    ''' </summary>
    ''' <param name="dataColl">List of values that will be put into the data string</param>
    ''' <returns>Created data string for export</returns>
    Private Function CreateDataString(dataColl As List(Of clsValueDate)) As String

        Dim dataString As String = ""

        Try
            Dim sb As New StringBuilder

            For Each item As clsValueDate In dataColl
                ' Datum is formatted with the current culture here, unlike the ISO "O" format that
                ' GetExportData uses.
                Dim timeStamp As String = item.Datum.ToString
                Dim nextLine As String = $"{timeStamp};{item.WertAsString}"
                sb.Append(nextLine)
                sb.AppendLine()
            Next

            dataString = sb.ToString()

        Catch ex As Exception
            Logging.LogError(ex)
        End Try

        ' If building fails, the empty string is returned, because dataString is only assigned
        ' after the loop completes.
        Return dataString

    End Function

    Private Sub SaveData(location As String, dataString As String)

        Try
            IO.File.WriteAllText(location, dataString)
        Catch ex As Exception
            Logging.LogError(ex)
            ' The exception is rethrown after logging, so the export handler's catch sees the
            ' failure and skips the success toast.
            Throw
        End Try

    End Sub

    Private Sub OpenExportDirectoryChooser_Button_Click(sender As Object, e As RoutedEventArgs)

        Try
            Dim openFolder As New Forms.FolderBrowserDialog With {
                    .Description = SiMon_Languages.Resources.select_export_directory,
                    .RootFolder = Environment.SpecialFolder.DesktopDirectory,
                    .ShowNewFolderButton = True
                }

            ' Cancelling the dialog leaves the current ExportDirectory unchanged.
            If openFolder.ShowDialog <> Forms.DialogResult.OK Then Exit Sub

            ExportDirectory = openFolder.SelectedPath
        Catch ex As Exception
            Logging.LogError(ex)
        End Try

    End Sub

    Private Function GetExportData(sourceDiagram As simonDiagramm2) As String

        'First gather all relevant diagram information and check them for validity
        If sourceDiagram Is Nothing Then Return Nothing

        ' Any missing piece (diagram, model, storage, data) yields Nothing, which the export
        ' handler turns into an exception.
        Dim diagramModel = sourceDiagram.CurrentDiagramControl?.MyModel

        If diagramModel Is Nothing Then Return Nothing

        Dim dataStorage = _Cache.DiagramDataStorage

        If dataStorage Is Nothing Then Return Nothing

        Dim diagramData As Dictionary(Of clsDiagramDataKonfig, List(Of clsValueDate)) = dataStorage.GetAdvancedDiagramData(sourceDiagram, OnlyExportVisibleItems)

        If diagramData Is Nothing Then Return Nothing


        'Now set up values for further processing
        Dim dataDictionary = diagramData.ToDictionary(Function(x) x.Key, Function(x) CreateValueDictionary(x.Value))


        ' The rows are the union of all series timestamps, with duplicates removed and sorted
        ' ascending. Example: series A at 10:00 and 10:02 plus series B at 10:01 gives three rows:
        ' 10:00, 10:01, 10:02.
        Dim dates As IOrderedEnumerable(Of Date) =
            diagramData.
            Select(Function(x) x.Value).
            SelectMany(Function(x) x).
            Select(Function(x) x.Datum).
            Distinct.
            OrderBy(Function(x) x)

        ' The keys are fixed in one list so that both header lines and every data row walk the
        ' series in the same column order.
        Dim orderedKeys As List(Of clsDiagramDataKonfig) = diagramData.Keys.ToList
        Dim headline_1 As String = String.Join(";", orderedKeys.Select(Function(x) x.DK.sName))
        Dim headline_2 As String = String.Join(";", orderedKeys.Select(Function(x) x.DK.bez))

        ' NaN means "no value seen yet", so with filling on, cells before a series' first value
        ' still stay empty.
        Dim LastKnownValues As Dictionary(Of clsDiagramDataKonfig, Double) = orderedKeys.ToDictionary(Function(x) x, Function(x) Double.NaN)
        ' The setting is read once, so the whole export uses one value even if the checkbox
        ' changes during the background run.
        Dim fillMissing As Boolean = FillMissingValues

        Dim emptyValue As Func(Of clsDiagramDataKonfig, String) =
            Function(title As clsDiagramDataKonfig)
                ' Example: A has 1.5 at 10:00 and nothing at 10:01. With filling on, the 10:01
                ' cell reads 1.5; with it off, the cell is empty.
                If fillMissing AndAlso LastKnownValues.ContainsKey(title) AndAlso Not Double.IsNaN(LastKnownValues(title)) Then
                    Return LastKnownValues(title).ToString()
                End If
                Return ""
            End Function


        'Here, actually start putting data into a string
        Dim sb As New StringBuilder

        sb.AppendLine($"#Date;{headline_1}")
        sb.AppendLine($"#Date;{headline_2}")

        For Each date_ As Date In dates

            ' The "O" round-trip format keeps full precision and the Kind offset, so row
            ' timestamps sort and parse unambiguously.
            sb.Append(date_.ToString("O"))

            For Each key As clsDiagramDataKonfig In orderedKeys

                sb.Append(";"c)

                Dim values As Dictionary(Of Date, Double) = dataDictionary(key)

                If values.ContainsKey(date_) Then
                    Dim nextValue As Double = values(date_)
                    ' The Double is written with the current culture's formatting, and the filled
                    ' value from emptyValue uses the same formatting.
                    sb.Append(nextValue)
                    If LastKnownValues.ContainsKey(key) Then
                        LastKnownValues(key) = nextValue
                    End If
                Else
                    ' The separator has already been appended, so a missing value still produces
                    ' an empty cell and keeps the columns aligned.
                    sb.Append(emptyValue(key))
                End If

            Next

            sb.AppendLine()

        Next

        'Return data string
        Return sb.ToString()

    End Function

    Private Shared Function CreateValueDictionary(valueCollection As List(Of clsValueDate)) As Dictionary(Of Date, Double)

        ' Grouping by Datum keeps ToDictionary from throwing on duplicate timestamps; the last
        ' entry in list order wins. Example: values 3 then 4 at the same time give 4.
        Return valueCollection.GroupBy(Function(x) x.Datum).ToDictionary(Function(x) x.Key, Function(x) x.LastOrDefault.WertNumeric)

    End Function

    Private Function GetValidExportFilepath() As String

        Dim exportDir As String = ExportDirectory
        Dim fileName As String = ExportFileName

        Dim exportFilePath As String = Nothing

        ' The checks run in order, and the first failure shows its message box and aborts the
        ' export by returning Nothing.
        If Not IsValidDirectory(exportDir) Then
            MessageBox.Show(SiMon_Languages.Resources.export_directory_part_not_valid, SiMon_Languages.Resources.no_valid_export_directory_path, MessageBoxButton.OK, MessageBoxImage.Error)
            Return Nothing
        End If

        If String.IsNullOrWhiteSpace(fileName) OrElse fileName.IndexOfAny(Path.GetInvalidFileNameChars) > -1 Then
            MessageBox.Show(SiMon_Languages.Resources.file_name_not_valid, SiMon_Languages.Resources.no_valid_file_name, MessageBoxButton.OK, MessageBoxImage.Error)
            Return Nothing
        End If

        ' The timestamp is taken at export time, not when the preview was built.
        fileName = GetTimestampedFileName(fileName)
        exportFilePath = Path.Combine(exportDir, fileName)
        ' ChangeExtension replaces any extension the user typed, so "data.txt" becomes "data.csv".
        exportFilePath = Path.ChangeExtension(exportFilePath, ".csv")

        ' The existence check runs on the timestamped name, so with timestamps on, a clash only
        ' happens for two exports in the same second.
        If OverwriteIfExists = False AndAlso File.Exists(exportFilePath) Then
            MessageBox.Show(SiMon_Languages.Resources.file_already_exists_cannot_continue, SiMon_Languages.Resources.file_already_exists, MessageBoxButton.OK, MessageBoxImage.Error)
            Return Nothing
        End If

        Return exportFilePath

    End Function

    Private Function GetTimestampedFileName(filename As String) As String
        Dim resultingFilename As String = filename

        If AppendTimestamp Then
            ' Uses local time with second resolution.
            Dim resultingTimestamp As String = Now.ToString("yyyyMMdd_HHmmss")
            resultingFilename = $"{resultingTimestamp}_{filename}"
        End If

        Return resultingFilename
    End Function

    Private Function IsValidDirectory(directoryPath As String) As Boolean
        If String.IsNullOrWhiteSpace(directoryPath) Then Return False

        Return IO.Directory.Exists(directoryPath)
    End Function

    Private Sub UpdateResultingPath()
        Dim exportFolder As String = ExportDirectory
        ' Nothing is coalesced to an empty string so the preview can still be built before a
        ' directory or name is chosen.
        exportFolder = If(exportFolder, "")
        Dim fileName As String = ExportFileName
        fileName = If(fileName, "")

        Dim timestampedFilename As String = GetTimestampedFileName(fileName)

        Dim filePathWithoutEnding As String = Path.ChangeExtension(timestampedFilename, ".csv")

        ResultingFilePath = Path.Combine(exportFolder, filePathWithoutEnding)
    End Sub

    Private Sub OpenContainingFolder_Button_Click(sender As Object, e As RoutedEventArgs)

        Try
            ' Without a valid directory, Explorer opens "." instead, which is the process's
            ' current working directory.
            Dim directory As String = If(IsValidDirectory(ExportDirectory), ExportDirectory, ".")
            Process.Start("explorer.exe", directory)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' As an Async Sub, the handler's exceptions cannot reach a caller, so every failure is caught
    ''' and logged here.
    ''' </summary>
    Private Async Sub StartExport_Button_Click(sender As Object, e As RoutedEventArgs)

        Try
            ' Validation stays on the UI thread because it may show message boxes.
            Dim exportFilepath As String = GetValidExportFilepath()

            ' Leaving here still runs Finally, so RaiseBusy(False) is called even though busy was
            ' never raised.
            If exportFilepath Is Nothing Then Exit Sub

            RaiseBusy(True, SiMon_Languages.Resources.wait_exporting)

            ' Data gathering, string building and file writing all run on the thread pool, keeping
            ' the UI responsive during large exports.
            Await Task.Run(Sub()
                               Dim exportData As String = GetExportData(Diagram)
                               ' Throwing here routes the "no data" case to the catch, so it is
                               ' logged and the success toast is skipped.
                               If exportData Is Nothing Then Throw New InvalidOperationException("No diagram data available for export.")
                               SaveData(exportFilepath, exportData)
                           End Sub)

            RaiseToastNotification(SiMon_Languages.Resources.succesfully_exported)
        Catch ex As Exception
            Logging.LogError(ex)
        Finally
            RaiseBusy(False, "")
        End Try

    End Sub

End Class
