' Shows the text held in a clsDataKonfig's LastValue as a table in a WPF DataGrid, can write edits
' back to the host and can export the text to a file. The parser is picked by DisplayDataType:
' column-wise JSON, semicolon CSV, or one of two simulation job JSON layouts. On Loaded the
' control finds its config object, subscribes to it, builds the table, then sets button visibility
' and the editing mode, in that order. Setting TargetDataKonfigObject copies the object into a
' plain field, and the table builder reads that field. When the grid is saved it is turned back
' into JSON or CSV and posted through CacheInstance.WebsocketSender, unless the result equals the
' last string sent.
Imports System.IO
Imports System.Text.Json.Nodes
Imports System.Windows
Imports System.Windows.Controls
Imports HandyControl.Tools.Extension
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports SiMon_Classes

Public Class simonDataDisplay

    ''' <summary>
    ''' Last string sent to the host, or marked as saved. SendChangedDataStringToHost compares
    ''' against it so the same text is not posted twice in a row.
    ''' </summary>
    Private _LastSavedString As String = ""
    ''' <summary>
    ''' Plain field mirror of TargetDataKonfigObject, filled by TargetDataKonfigObjectChanged.
    ''' CreateDataTableFromDKValue reads this field instead of calling GetValue.
    ''' </summary>
    Private _TargetDataKonfigObjectForThreads As clsDataKonfig
    ''' <summary>
    ''' Picks the parser in CreateDataTableFromDKValue, the serializer in
    ''' SaveConfigurationBasedOnDataType and the file extension on export.
    ''' </summary>
    Private _DisplayDataType As DataDisplayKind = DataDisplayKind.JSON
    ''' <summary>
    ''' Header of the row-number column that both simulation job layouts add as the first key of
    ''' each row.
    ''' </summary>
    Private _DisplayCounterName As String = "Job count"
    ''' <summary>
    ''' This flag and the two below are read only by SetInitialButtonVisibility, which runs from
    ''' Loaded. Changing them after load does not change what the buttons show.
    ''' </summary>
    Private _ShowExportButton As Boolean = False
    Private _ShowEditButton As Boolean = False
    Private _ShowSaveButton As Boolean = False

#Region "Routed Events"

    ''' <summary>
    ''' Key into CacheInstance.NewDKCacheDictionary. It is used at load only when
    ''' TargetDataKonfigObject is still Nothing.
    ''' </summary>
    Public Shared ReadOnly TargetDataKonfigProperty As DependencyProperty =
        DependencyProperty.Register("TargetDataKonfig", GetType(String),
                                    GetType(simonDataDisplay),
                                    New FrameworkPropertyMetadata(
                                        "",
                                        FrameworkPropertyMetadataOptions.SubPropertiesDoNotAffectRender,
                                        New PropertyChangedCallback(AddressOf TargetDataKonfigChanged)))

    ''' <summary>
    ''' The config object whose LastValue is displayed. Its change callback keeps
    ''' TargetDataKonfigObjectForThreads in step with it.
    ''' </summary>
    Public Shared ReadOnly TargetDataKonfigObjectProperty As DependencyProperty =
        DependencyProperty.Register("TargetDataKonfigObject", GetType(clsDataKonfig),
                                    GetType(simonDataDisplay),
                                    New FrameworkPropertyMetadata(
                                        Nothing,
                                        FrameworkPropertyMetadataOptions.SubPropertiesDoNotAffectRender,
                                        New PropertyChangedCallback(AddressOf TargetDataKonfigObjectChanged)))

    ''' <summary>
    ''' Every change rebuilds the grid. The rebuild reads the config object's LastValue, not this
    ''' string, while Export writes this string as it is.
    ''' </summary>
    Public Shared ReadOnly DisplayContentProperty As DependencyProperty =
        DependencyProperty.Register("DisplayContent", GetType(String),
                                    GetType(simonDataDisplay),
                                    New FrameworkPropertyMetadata(
                                        "",
                                        FrameworkPropertyMetadataOptions.AffectsRender,
                                        New PropertyChangedCallback(AddressOf DisplayContentChanged)))

    ''' <summary>
    ''' Current editing state. SwapEditingMode flips it, and its value at load time decides whether
    ''' the grid starts read-only.
    ''' </summary>
    Public Shared ReadOnly EnableEditingProperty As DependencyProperty =
        DependencyProperty.Register("EnableEditing", GetType(Boolean),
                                    GetType(simonDataDisplay),
                                    New FrameworkPropertyMetadata(
                                        False,
                                        FrameworkPropertyMetadataOptions.AffectsRender,
                                        New PropertyChangedCallback(AddressOf EnableEditingChanged)))

    ''' <summary>
    ''' If blank, the edit button toggles editing directly. Otherwise these names go into the login
    ''' check before editing can be turned on.
    ''' </summary>
    Public Shared ReadOnly LoginNamesProperty As DependencyProperty =
        DependencyProperty.Register("LoginNames", GetType(String),
                                    GetType(simonDataDisplay),
                                    New FrameworkPropertyMetadata(
                                        "",
                                        FrameworkPropertyMetadataOptions.AffectsRender,
                                        New PropertyChangedCallback(AddressOf LoginNamesChanged)))
    ''' <summary>
    ''' Passed unchanged into clsSiMonLoginData for the login check.
    ''' </summary>
    Public Shared ReadOnly DisplayInputProperty As DependencyProperty =
        DependencyProperty.Register("DisplayInput", GetType(Integer),
                                    GetType(simonDataDisplay),
                                    New FrameworkPropertyMetadata(
                                        0,
                                        FrameworkPropertyMetadataOptions.AffectsRender,
                                        New PropertyChangedCallback(AddressOf DisplayInputChanged)))


    ''' <summary>
    ''' When True, each change of the grid's current cell sends the whole table back to the host.
    ''' </summary>
    Public Shared ReadOnly AutoSaveChangesProperty As DependencyProperty =
        DependencyProperty.Register("AutoSaveChangesProperty", GetType(Boolean),
                                    GetType(simonDataDisplay),
                                    New FrameworkPropertyMetadata(
                                        False,
                                        FrameworkPropertyMetadataOptions.AffectsRender,
                                        New PropertyChangedCallback(AddressOf AutoSaveChangesChanged)))
    ''' <summary>
    ''' JSON is 0 and CSV is 1. The two simulation layouts have fixed values 10 and 11.
    ''' </summary>
    Public Enum DataDisplayKind
        JSON
        CSV
        SimulationJobJSON = 10
        SimulationJobResultJSON = 11
    End Enum

#End Region

#Region "Initializationa and loading"

    ''' <summary>
    ''' The config object comes from the TargetDataKonfigObject property first, then from the cache
    ''' lookup by key. If neither gives one, the control leaves the grid, buttons and editing state
    ''' as the XAML defines them.
    ''' </summary>
    Private Sub simonDataDisplay_Loaded(sender As Object, e As RoutedEventArgs)
        Try
            If PortingFromFramework.IsNothing(TargetDataKonfigObject) Then
                If String.IsNullOrEmpty(TargetDataKonfig) Then
                    Exit Sub
                End If
                ' TryGetValue receives the property ByRef, so VB writes the found object back
                ' through the setter. That fires TargetDataKonfigObjectChanged, which fills the
                ' mirror field before CreateDataTableFromDKValue reads it.
                If Not CacheInstance.NewDKCacheDictionary.TryGetValue(TargetDataKonfig, TargetDataKonfigObject) Then
                    Exit Sub
                End If
            End If
            ' Each Loaded adds the handler once and each Unloaded removes it, so the two events
            ' must stay paired.
            AddHandler TargetDataKonfigObject.ValueChanged, AddressOf TargetDataKonfigObject_ValueChanged
            ' The table is built before the button and editing setup, so a parse failure, which is
            ' logged inside, still lets those steps run.
            CreateDataTableFromDKValue()
            SetInitialButtonVisibility()
            InitializeVisualBasedOnEditingMode()

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private Sub simonDataDisplay_PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
        Try

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private Sub simonDataDisplay_Unloaded(sender As Object, e As RoutedEventArgs)
        Try
            If PortingFromFramework.IsNothing(TargetDataKonfigObject) Then
                Exit Sub
            End If
            ' Detaches from the config object so it no longer holds a reference to this control
            ' after unload.
            RemoveHandler TargetDataKonfigObject.ValueChanged, AddressOf TargetDataKonfigObject_ValueChanged
            RemoveHandler Me.PropertyChanged, AddressOf simonDataDisplay_PropertyChanged
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private Sub TargetDataKonfigObject_ValueChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
        Try

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Exports the DisplayContent string, not the grid contents. It does nothing when that string
    ''' is blank or the folder dialog is cancelled.
    ''' </summary>
    Private Sub Export_Click(sender As Object, e As RoutedEventArgs)
        If String.IsNullOrWhiteSpace(DisplayContent) Then
            Exit Sub
        End If
        Dim path As String = AskForExportPath()
        If String.IsNullOrWhiteSpace(path) Then
            Exit Sub
        End If
        WriteExportDataToFile(DisplayContent, path)
    End Sub

    Private Sub SaveEdit_Click(sender As Object, e As RoutedEventArgs)
        ' Sends the grid's current table to the host, in the same way as an auto-save does.
        SaveConfigurationBasedOnDataType(displayDataGrid)
    End Sub

#End Region

#Region "Properties"
    Public Property TargetDataKonfig As String
        Get
            Return GetValue(TargetDataKonfigProperty)
        End Get
        Set(ByVal value As String)
            SetValue(TargetDataKonfigProperty, value)
        End Set
    End Property
    Private Shared Sub TargetDataKonfigChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Public Property TargetDataKonfigObjectForThreads As clsDataKonfig
        Get
            Return _TargetDataKonfigObjectForThreads
        End Get
        Set(value As clsDataKonfig)
            _TargetDataKonfigObjectForThreads = value
        End Set
    End Property
    Public Property TargetDataKonfigObject As clsDataKonfig
        Get
            Return GetValue(TargetDataKonfigObjectProperty)
        End Get
        Set(ByVal value As clsDataKonfig)
            SetValue(TargetDataKonfigObjectProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Copies the new object, or Nothing, into the plain field. Setting the property to Nothing
    ''' therefore makes later rebuilds exit at once.
    ''' </summary>
    Private Shared Sub TargetDataKonfigObjectChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            Dim sender As simonDataDisplay = d
            sender.TargetDataKonfigObjectForThreads = e.NewValue
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Public Property DisplayContent As String
        Get
            Return GetValue(DisplayContentProperty)
        End Get
        Set(ByVal value As String)
            SetValue(DisplayContentProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Ignores senders of any other type, then rebuilds the grid from the config object.
    ''' </summary>
    Private Shared Sub DisplayContentChanged(d As DependencyObject,
                                             e As DependencyPropertyChangedEventArgs)

        Try
            Dim sender As simonDataDisplay = TryCast(d, simonDataDisplay)
            If sender Is Nothing Then
                Exit Sub
            End If
            sender.CreateDataTableFromDKValue()
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub
    Public Property EnableEditing As Boolean
        Get
            Return GetValue(EnableEditingProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(EnableEditingProperty, value)
        End Set
    End Property
    Private Shared Sub EnableEditingChanged(d As DependencyObject,
                                            e As DependencyPropertyChangedEventArgs)

        Try
            Dim sender As simonDataDisplay = TryCast(d, simonDataDisplay)
            If sender Is Nothing Then
                Exit Sub
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' A plain property, not a dependency property. Changing it does not rebuild the grid until
    ''' something else calls CreateDataTableFromDKValue.
    ''' </summary>
    Public Property DisplayDataType As DataDisplayKind
        Get
            Return _DisplayDataType
        End Get
        Set(value As DataDisplayKind)
            SetProperty(_DisplayDataType, value)
        End Set
    End Property

    Public Property DisplayCounterName As String
        Get
            Return _DisplayCounterName
        End Get
        Set(value As String)
            SetProperty(_DisplayCounterName, value)
        End Set
    End Property
    Public Property ShowExportButton As Boolean
        Get
            Return _ShowExportButton
        End Get
        Set(value As Boolean)
            SetProperty(_ShowExportButton, value)
        End Set
    End Property
    Public Property ShowEditButton As Boolean
        Get
            Return _ShowEditButton
        End Get
        Set(value As Boolean)
            SetProperty(_ShowEditButton, value)
        End Set
    End Property
    Public Property ShowSaveButton As Boolean
        Get
            Return _ShowSaveButton
        End Get
        Set(value As Boolean)
            SetProperty(_ShowSaveButton, value)
        End Set
    End Property
    Public Property LoginNames As String
        Get
            Return GetValue(LoginNamesProperty)
        End Get
        Set(ByVal value As String)
            SetValue(LoginNamesProperty, value)
        End Set
    End Property

    Private Shared Sub LoginNamesChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub
    Public Property DisplayInput As Integer
        Get
            Return GetValue(DisplayInputProperty)
        End Get
        Set(ByVal value As Integer)
            SetValue(DisplayInputProperty, value)
        End Set
    End Property

    Private Shared Sub DisplayInputChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Public Property AutoSaveChanges As Boolean
        Get
            Return GetValue(AutoSaveChangesProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(AutoSaveChangesProperty, value)
        End Set
    End Property
    Private Shared Sub AutoSaveChangesChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

#End Region

#Region "Subs and Functions"

    ''' <summary>
    ''' A missing config object leaves the grid untouched, while a blank LastValue clears it. Parse
    ''' errors from the chosen builder are caught and logged here, so the grid keeps its previous
    ''' ItemsSource. A kind outside the four cases only refreshes the grid.
    ''' </summary>
    Public Sub CreateDataTableFromDKValue()
        Try
            If PortingFromFramework.IsNothing(TargetDataKonfigObjectForThreads) Then
                Exit Sub
            End If
            Dim rawJSON As String = TargetDataKonfigObjectForThreads.LastValue
            If String.IsNullOrWhiteSpace(rawJSON) Then
                displayDataGrid.ItemsSource = Nothing
                displayDataGrid.Items.Refresh()
                Exit Sub
            End If

            Select Case DisplayDataType
                Case DataDisplayKind.JSON
                    CreateDataTableFromBasicJSON(rawJSON)
                Case DataDisplayKind.CSV
                    CreateDataTableFromBasicCSV(rawJSON)
                Case DataDisplayKind.SimulationJobJSON
                    CreateDataTableFromSimulationJobJSON(rawJSON)
                Case DataDisplayKind.SimulationJobResultJSON
                    CreateDataTableFromSimulationJobResultJSON(rawJSON)
            End Select
            displayDataGrid.Items.Refresh()
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Expects a JSON object that maps column names to lists of strings. For example,
    ''' {"A":["1","2"],"B":["3","4"]} gives columns A and B and the rows (1,3) and (2,4).
    ''' </summary>
    Private Sub CreateDataTableFromBasicJSON(rawStringData As String)
        Dim buffArray As Dictionary(Of String, List(Of String)) = JsonConvert.DeserializeObject(Of Dictionary(Of String, List(Of String)))(rawStringData)
        Dim dTable As New DataTable

        For Each key As String In buffArray.Keys
            dTable.Columns.Add(key)
        Next

        ' The row count comes from the first column's list. A shorter list in another column
        ' throws on indexing, and an empty object makes First throw. Both are logged by the
        ' caller.
        Dim count As Integer = buffArray.Values.First.Count
        For cntRows As Integer = 0 To count - 1
            Dim aNewRow As DataRow = dTable.NewRow
            For Each aKey As String In buffArray.Keys
                aNewRow(aKey) = buffArray(aKey)(cntRows)
            Next
            dTable.Rows.Add(aNewRow)
        Next
        displayDataGrid.ItemsSource = dTable.DefaultView
    End Sub

    ''' <summary>
    ''' Expects an array of arrays. Each inner element has JobDataKonfig as the column name and
    ''' JobValue as the cell, and each inner array becomes one row. For example,
    ''' [[{"JobDataKonfig":"X","JobValue":5}]] gives one row {DisplayCounterName:"1", X:"5"}. The
    ''' rows are built as JObjects and passed through Newtonsoft's DataTable converter.
    ''' </summary>
    Private Sub CreateDataTableFromSimulationJobJSON(rawStringData As String)
        Dim dTable As New DataTable
        Dim rawObjects As JArray = JArray.Parse(rawStringData)
        Dim newJSON As New JArray

        'Iterate through the array of objects
        'Note: the following code is not suitable for multiple dimensions arrays
        Dim keyCounter As Integer = 1
        For Each row As JArray In rawObjects
            Dim buffRow As New JObject
            ' Rows are numbered 1, 2, 3… in input order, stored as strings.
            buffRow(DisplayCounterName) = keyCounter.ToString

            For Each dkEntry As JObject In row
                Dim key As String = dkEntry("JobDataKonfig").ToString
                Dim value As String = dkEntry("JobValue").ToString
                ' Values are converted with ToString, so every cell becomes a string whatever its
                ' JSON type. A repeated key within one inner array overwrites the earlier value.
                buffRow(key) = value
            Next
            newJSON.Add(buffRow)
            keyCounter += 1
        Next
        Dim jsonTable As String = JsonConvert.SerializeObject(newJSON, Formatting.Indented)
        dTable = JsonConvert.DeserializeObject(Of DataTable)(jsonTable)
        displayDataGrid.ItemsSource = dTable.DefaultView
        ' Stores the raw input as the last saved string, so a later save that yields this exact
        ' text is not posted.
        _LastSavedString = rawStringData ' directly mark as saved
    End Sub

    ''' <summary>
    ''' Expects an array of objects, each with JobCount and a ListOfResults array of
    ''' JobDataKonfig/JobValue pairs. JobCount goes into the counter column. Here values keep their
    ''' JSON type instead of being made into strings.
    ''' </summary>
    Private Sub CreateDataTableFromSimulationJobResultJSON(rawStringData As String)
        Dim dTable As New DataTable
        Dim rawObjects As JArray = JArray.Parse(rawStringData)
        Dim newJSON As New JArray

        For Each row As JObject In rawObjects
            Dim buffRow As New JObject
            buffRow(DisplayCounterName) = row("JobCount")

            For Each dkEntry As JObject In row("ListOfResults")
                buffRow(dkEntry("JobDataKonfig").ToString) = dkEntry("JobValue")
            Next
            newJSON.Add(buffRow)

        Next
        Dim jsonTable As String = JsonConvert.SerializeObject(newJSON, Formatting.Indented)
        dTable = JsonConvert.DeserializeObject(Of DataTable)(jsonTable)
        displayDataGrid.ItemsSource = dTable.DefaultView
    End Sub

    ''' <summary>
    ''' Splits on LF only. A trailing CR is removed by the Trim on each header and cell, so
    ''' "A;B\r\n1;2\r\n" gives columns A and B, one row (1,2), and the blank last line is skipped.
    ''' </summary>
    Private Sub CreateDataTableFromBasicCSV(rawStringData As String)
        ' Datatable mit Spaltennamen und zeilenweise Daten
        Dim dTable As New DataTable
        Dim rowsRaw() As String = rawStringData.Split(vbLf)
        If rowsRaw.Length <= 0 Then
            Exit Sub
        End If
        'Spaltennamen holen indem die erste Zeile mit Spaltennamen als Arrayelemente in eine Array - Elementen getrennt werden
        Dim columnsRaw As String = rowsRaw(0)
        Dim columnListRaw() As String = columnsRaw.Split(";")
        If columnListRaw.Length <= 0 Then
            Exit Sub
        End If

        For Each aColName As String In columnListRaw
            ' A repeated header name makes Columns.Add throw, and the caller logs it.
            dTable.Columns.Add(aColName.Trim)
        Next

        For cntRows As Integer = 1 To rowsRaw.Length - 1
            Dim aNewRowRaw As String = rowsRaw(cntRows)
            If String.IsNullOrWhiteSpace(aNewRowRaw) Then
                Continue For
            End If

            Dim cellList() As String = aNewRowRaw.Split(";")
            If cellList.Length <= 0 Then
                Continue For
            End If
            For entries As Integer = 0 To cellList.Length - 1
                cellList(entries) = cellList(entries).Trim
            Next

            ' A line with fewer cells than columns leaves the rest empty. A line with more cells
            ' makes Rows.Add throw, and the caller logs it.
            dTable.Rows.Add(cellList)
        Next
        displayDataGrid.ItemsSource = dTable.DefaultView
    End Sub

    ''' <summary>
    ''' Uses the Windows Forms folder dialog and returns Nothing on cancel, which Export_Click
    ''' treats as blank.
    ''' </summary>
    Private Shared Function AskForExportPath() As String
        Dim folderDlg As New Forms.FolderBrowserDialog()
        Dim name As System.Windows.Forms.DialogResult = folderDlg.ShowDialog()
        If name = System.Windows.Forms.DialogResult.OK Then
            Return folderDlg.SelectedPath
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' The file is named "&lt;ticks&gt;_DataExport" plus an extension, inside the chosen folder,
    ''' which is created if it does not exist. Any failure is logged and no file is written.
    ''' </summary>
    Private Sub WriteExportDataToFile(exportData As String, exportFilePath As String)
        If String.IsNullOrWhiteSpace(exportData) Then
            Exit Sub
        End If
        Try
            Dim timeStampString As String = DateTime.Now.Ticks.ToString
            ' Default for exportname
            Dim internalFileName As String = String.Format("{0}_DataExport", timeStampString)
            Dim targetFilePath As String

            If Not Path.Exists(exportFilePath) Then
                Dim direct As DirectoryInfo = Directory.CreateDirectory(exportFilePath)
            End If

            ' Ensure stored JSON readable
            Select Case DisplayDataType
                Case DataDisplayKind.JSON, DataDisplayKind.SimulationJobJSON, DataDisplayKind.SimulationJobResultJSON
                    ' For the JSON kinds the text is parsed with System.Text.Json and written
                    ' again in indented form. Text that is not valid JSON throws here, so nothing
                    ' is exported.
                    exportData = JsonNode.Parse(exportData).ToString
                    internalFileName &= ".json"
                Case DataDisplayKind.CSV
                    internalFileName &= ".csv"
            End Select

            targetFilePath = Path.Combine(exportFilePath, internalFileName)
            File.WriteAllText(targetFilePath, exportData)
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each button is shown or collapsed to match its flag. The menu expander is collapsed only
    ''' when all three flags are off, and it is never set visible here.
    ''' </summary>
    Private Sub SetInitialButtonVisibility()
        If Not export_Button Is Nothing Then
            If ShowExportButton Then
                export_Button.Visibility = Visibility.Visible
            Else
                export_Button.Visibility = Visibility.Collapsed
            End If
        End If
        If Not enableEdit_Button Is Nothing Then
            If ShowEditButton Then
                enableEdit_Button.Visibility = Visibility.Visible
            Else
                enableEdit_Button.Visibility = Visibility.Collapsed
            End If
        End If
        If Not saveEdit_Button Is Nothing Then
            If ShowSaveButton Then
                saveEdit_Button.Visibility = Visibility.Visible
            Else
                saveEdit_Button.Visibility = Visibility.Collapsed
            End If
        End If

        If Not ShowSaveButton AndAlso
           Not ShowExportButton AndAlso
           Not ShowEditButton Then
            menu_Expander.Visibility = Visibility.Collapsed
        End If
    End Sub

#End Region

#Region "DataDisplay functions"

    ''' <summary>
    ''' CurrentCellChanged fires as focus moves between cells. With auto-save on, each move sends
    ''' the whole table, and the _LastSavedString check drops sends whose text has not changed.
    ''' </summary>
    Private Sub DataDisplay_CurrentCellChanged(sender As Object, e As EventArgs)
        If Not AutoSaveChanges Then
            Exit Sub
        End If
        Dim dataGrid As DataGrid = sender
        SaveConfigurationBasedOnDataType(dataGrid)
    End Sub

    ''' <summary>
    ''' Only the JSON and CSV kinds are converted back. For the simulation kinds newData stays the
    ''' empty string and is passed on as is.
    ''' </summary>
    Private Sub SaveConfigurationBasedOnDataType(dataDisplayGrid As DataGrid)
        If dataDisplayGrid Is Nothing Then
            Exit Sub
        End If
        Dim newData As String = ""
        Select Case DisplayDataType
            Case DataDisplayKind.JSON
                newData = CreateBasicJSONFromDataTable(dataDisplayGrid)
            Case DataDisplayKind.CSV
                newData = CreateBasicCSVFromDataTable(dataDisplayGrid)
        End Select
        SendChangedDataStringToHost(newData)
    End Sub

    ''' <summary>
    ''' Reverses CreateDataTableFromBasicJSON column by column. For example, columns A and B with
    ''' rows (1,3) and (2,4) give {"A":["1","2"],"B":["3","4"]}. ItemsSource must be the DataView
    ''' that the builders set, and empty cells become "".
    ''' </summary>
    Private Function CreateBasicJSONFromDataTable(dataDisplayGrid As DataGrid) As String
        Dim view As DataView = dataDisplayGrid.ItemsSource
        Dim newTable As DataTable = view.ToTable

        Dim newData = New Dictionary(Of String, List(Of String))
        'Spaltenweise aus dem Datatable die Strings holen und in das Dictionary einfügen
        For Each col As DataColumn In newTable.Columns
            Dim colList As New List(Of String)
            For Each row As DataRow In newTable.Rows
                colList.Add(row(col).ToString)
            Next
            newData.Add(col.ColumnName, colList)
        Next

        ' Dictionary zu JSON serialisieren
        Dim jsonString As String = JsonConvert.SerializeObject(newData, Formatting.None)
        Return jsonString
    End Function

    Private Function CreateBasicCSVFromDataTable(dataDisplayGrid As DataGrid) As String
        Dim view As DataView = dataDisplayGrid.ItemsSource
        Dim newTable As DataTable = view.ToTable

        Dim csvString As String = ConvertDataTableToCSVString(newTable)
        Return csvString
    End Function

    ''' <summary>
    ''' Writes the header and rows joined by ";" with CRLF line ends. For example, columns A and B
    ''' with the row ("1", blank) give "A;B\r\n1;\r\n". Whitespace-only cells are written empty, and
    ''' values are not quoted.
    ''' </summary>
    Private Function ConvertDataTableToCSVString(dTable As DataTable) As String
        Dim newString As New StringWriter

        'Colname schreiben
        For i As Integer = 0 To dTable.Columns.Count - 1
            ' DataColumn.ToString writes the column's name into the header line.
            newString.Write(dTable.Columns(i))
            If i < dTable.Columns.Count - 1 Then
                newString.Write(";")
            End If
        Next
        newString.Write(vbCrLf)

        For Each row In dTable.Rows
            For i As Integer = 0 To dTable.Columns.Count - 1
                Dim entry As String = row(i).ToString
                If Not String.IsNullOrWhiteSpace(entry) Then
                    newString.Write(row(i).ToString)
                End If
                If i < dTable.Columns.Count - 1 Then
                    newString.Write(";")
                End If
            Next
            newString.Write(vbCrLf)
        Next

        Return newString.ToString
    End Function

    ''' <summary>
    ''' The compare runs before the target checks, and the string is recorded even if no websocket
    ''' sender exists, so that exact text will not be sent again.
    ''' </summary>
    Private Sub SendChangedDataStringToHost(jsonString As String)
        If jsonString = _LastSavedString Then
            Exit Sub
        End If
        _LastSavedString = jsonString

        If TargetDataKonfigObject Is Nothing Then
            Exit Sub
        End If
        If CacheInstance Is Nothing Then
            Exit Sub
        End If

        With CacheInstance
            If .WebsocketSender Is Nothing Then
                Exit Sub
            End If
            With .WebsocketSender
                ' Posts the new text for the bound config object, with an empty string as the
                ' third argument.
                .PostDKToWebsocket(TargetDataKonfigObject, jsonString, "")
            End With
        End With

    End Sub

    ''' <summary>
    ''' Flips EnableEditing, then applies the matching grid and button state.
    ''' </summary>
    Private Sub SwapEditingMode()
        EnableEditing = Not EnableEditing
        If EnableEditing Then
            EnableEditingMode()
        Else
            DisableEditingMode()
        End If
    End Sub

    ''' <summary>
    ''' Makes the grid editable and shows the grid that holds the disable control in place of the
    ''' enable one.
    ''' </summary>
    Private Sub EnableEditingMode()
        displayDataGrid.IsReadOnly = False
        enableEdit_Grid.Visibility = Visibility.Collapsed
        disableEdit_Grid.Visibility = Visibility.Visible
    End Sub

    ''' <summary>
    ''' Makes the grid read-only and shows the enable control again.
    ''' </summary>
    Private Sub DisableEditingMode()
        displayDataGrid.IsReadOnly = True
        enableEdit_Grid.Visibility = Visibility.Visible
        disableEdit_Grid.Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Applies the EnableEditing value that holds at load time without changing it.
    ''' </summary>
    Private Sub InitializeVisualBasedOnEditingMode()
        If EnableEditing Then
            EnableEditingMode()
        Else
            DisableEditingMode()
        End If
    End Sub

    Private Sub RaiseUnsuccessfulLogin(input As String)

    End Sub

    ''' <summary>
    ''' Turning editing off, or toggling when no login names are set, happens directly. Turning it
    ''' on with names set waits for the login check and toggles only when that returns True.
    ''' </summary>
    Private Async Sub EnableEdit_Click(sender As Object, e As RoutedEventArgs)
        If String.IsNullOrWhiteSpace(LoginNames) Then
            SwapEditingMode()
            Exit Sub
        End If

        If EnableEditing Then
            SwapEditingMode()
            Exit Sub

        End If

        ' The login data bundles the names, cache, dialog service, DisplayInput and a callback for
        ' a failed login.
        Dim loginData As New clsSiMonLoginData(LoginNames, CacheInstance, DialogService, DisplayInput, AddressOf RaiseUnsuccessfulLogin)
        Dim result As Boolean = Await clsSiMonButtonLogin.CheckIfLoginNecessaryAndSuccessful(loginData)
        If result Then
            SwapEditingMode()
        End If
    End Sub

#End Region


End Class
