''' <summary>
''' Renders the columns and rows as a plain-text table framed by dashed separators and "|" borders.
''' Every line after the description is prefixed with LeftSidedWhitespace.
''' </summary>
Public Class FormattedTableBuilder
    Private ReadOnly _Builder As New text.StringBuilder
    Public Property HasHeaderRow As Boolean
    Public Property TableDescription As String = String.Empty
    Public ReadOnly Property Columns As New List(Of TableColumn)
    Public ReadOnly Property Rows As New List(Of TableRow)
    Public Property LeftSidedWhitespace As String = String.Empty

    ''' <summary>
    ''' Creates a new instance of this class
    ''' </summary>
    ''' <param name="columns">The requested columns</param>
    Public Sub New(ParamArray columns As TableColumn())
        ' The column objects themselves are kept, not copied, and Build writes the computed width
        ' into the autosizing ones.
        Me.Columns.AddRange(columns)
    End Sub
    ''' <summary>
    ''' Creates a new instance of this class
    ''' </summary>
    ''' <param name="columns">The requested columns</param>
    Public Sub New(columns As IEnumerable(Of TableColumn))
        Me.Columns.AddRange(columns)
    End Sub
    ''' <summary>
    ''' Set this table's description
    ''' </summary>
    ''' <param name="description">The description</param>
    ''' <returns>this</returns>
    Public Function AddTableDescription(description As String) As FormattedTableBuilder
        Me.TableDescription = description
        Return Me
    End Function
    ''' <summary>
    ''' Toggle the table to have a header row
    ''' </summary>
    ''' <returns>this</returns>
    Public Function AddHeaderRow() As FormattedTableBuilder
        Me.HasHeaderRow = True
        Return Me
    End Function
    ''' <summary>
    ''' Adds a row
    ''' </summary>
    ''' <param name="value">The value to place in the row</param>
    ''' <param name="tryCenter">If the value should attempt to be centered</param>
    ''' <returns>this</returns>
    Public Function AddSingleValueRow(value As Object, Optional tryCenter As Boolean = True) As FormattedTableBuilder
        ' value must not be Nothing. ToString runs here, so the row keeps the text as it is now.
        rows.Add(New TableRow(value.ToString, tryCenter))
        Return Me
    End Function
    ''' <summary>
    ''' Adds a row 
    ''' </summary>
    ''' <param name="values">The values to place per column</param>
    ''' <returns>this</returns>
    Public Function AddValueRow(values As IEnumerable(Of Object)) As FormattedTableBuilder
        ' Every value must be non-Nothing. TableRow copies the results into its list at once, so
        ' ToString runs now and later changes to the objects are not shown.
        rows.Add(New TableRow(values.Select(Function(ByVal x) x.ToString)))
        Return Me
    End Function
    Public Function SetSingleLeftSidedSpace() As FormattedTableBuilder
        Return SetWhitespace(1, WhitespaceType.Space)
    End Function
    Public Function SetWhitespace(count As Integer, type As WhitespaceType, Optional customWhitespace As String = "") As FormattedTableBuilder
        Dim WS As String = String.Empty
        ' Negative counts act as zero. Custom ignores count and uses customWhitespace as given.
        If (count < 0) Then count = 0
        Select Case type
            Case WhitespaceType.Space
                WS = New String(" "c, count)
            Case WhitespaceType.Tab
                WS = New String(ControlChars.Tab, count)
            Case WhitespaceType.Custom
                WS = customWhitespace
        End Select
        Me.LeftSidedWhitespace = WS
        Return Me
    End Function
    ''' <summary>
    ''' Builds the table
    ''' </summary>
    Public Function Build() As String
        Me._Builder.Clear()
        'Calculate the overall fixed width of the entire table
        Dim Width As Integer = CalculateWidth()

        'Apply the table's description
        AppendTableDescription()

        'Apply the header, if enabled
        AppendRowSeparator(Width)
        If Me.HasHeaderRow Then
            ' The header goes through the cell path, so header texts are padded and cut to the
            ' column widths like any other value.
            AppendRow(columns.Select(Function(ByVal x) x.Header))
            AppendRowSeparator(Width)
        End If

        'Apply each row, if present
        For Each Row In Me.Rows
            AppendRow(Row, Width)
        Next

        'Apply the bottom bracket (separator)
        AppendRowSeparator(Width)


        'Return the build table
        Return Me._Builder.ToString
    End Function
    ''' <summary>
    ''' Builds the table
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Build()
    End Function
    ''' <summary>
    ''' Appends the given description
    ''' </summary>
    ''' <returns>this</returns>
    Private Function AppendTableDescription() As FormattedTableBuilder
        With Me._Builder
            ' A blank description still writes an empty line, so the first separator always starts
            ' on its own line.
            If (String.IsNullOrWhiteSpace(Me.TableDescription)) Then
                .AppendLine()
            Else
                .AppendLine(Me.TableDescription)
            End If
            Return Me
        End With
    End Function
    ''' <summary>
    ''' Appends a left sided whitespace, if enabled 
    ''' </summary>
    Private Function AppendLeftSidedWhitespace() As FormattedTableBuilder
        If (String.IsNullOrEmpty(Me.LeftSidedWhitespace)) Then Return Me
        Me._Builder.Append(Me.LeftSidedWhitespace)
        Return Me
    End Function
    ''' <summary>
    ''' Appends a row separator
    ''' </summary>
    ''' <param name="width">The fixed width this table should be</param>
    ''' <returns>this</returns>
    Private Function AppendRowSeparator(width As Integer) As FormattedTableBuilder
        AppendLeftSidedWhitespace()
        Me._Builder.AppendLine(New String("-", width))
        Return Me
    End Function
    ''' <summary>
    ''' Appends a given row
    ''' </summary>
    ''' <param name="row">The row to append</param>
    ''' <param name="width">The fixed width this table should be</param>
    ''' <returns>this</returns>
    Private Function AppendRow(row As TableRow, width As Integer) As FormattedTableBuilder
        If (row.RowType = TableRow.TableRowType.ValuesForEachColumn) Then
            Return AppendRow(row.CellValues)
        Else
            Return AppendRow(row.RowSpanningValue, row.TryCenter, width)
        End If
    End Function
    ''' <summary>
    ''' Appends a single value to the row. The value will span the table's full width
    ''' </summary>
    ''' <param name="singleValueRow">The value to place into the row</param>
    ''' <param name="tryCenter">If the value should try to be centered</param>
    ''' <param name="width">The fixed width this table should be</param>
    ''' <returns>this</returns>
    Private Function AppendRow(singleValueRow As String, tryCenter As Boolean, width As Integer) As FormattedTableBuilder
        AppendLeftSidedWhitespace()
        With Me._Builder
            'Initialize row
            .Append("| ")
            'Calculate remaining space
            Dim Remaining As Integer = width - 4
            Dim Value As String = singleValueRow
            ' The text is cut to fit between "| " and " |", which take 4 of the width. The table
            ' must be at least 4 wide, otherwise Remaining is negative and Substring throws.
            If (singleValueRow.Length > Remaining) Then Value = Value.Substring(0, Remaining)
            Dim RemainingRowLength As Integer = Remaining - Value.Length
            Dim LeftSidedSpace As Integer = 0
            Dim RightSidedSpace As Integer = 0
            If (RemainingRowLength > 0) Then
                ' Any odd space goes to the right. For example, Remaining 11 with "ab" leaves 9,
                ' written as 4 spaces on the left and 5 on the right.
                If (tryCenter) Then
                    'Get sided
                    Dim temp As Double = RemainingRowLength / 2d
                    'Get Left, since we typically prioritze the left value
                    LeftSidedSpace = CInt(System.Math.Floor(temp))
                    RightSidedSpace = CInt(System.Math.Ceiling(temp))
                Else
                    LeftSidedSpace = 0
                    RightSidedSpace = RemainingRowLength
                End If
            End If
            .Append(New String(" "c, LeftSidedSpace))
            .Append(Value)
            .Append(New String(" "c, RightSidedSpace))
            .Append(" |").AppendLine()
            Return Me
        End With
    End Function
    ''' <summary>
    ''' Appends a list of cell values to the row. The values will appear per column
    ''' </summary>
    ''' <param name="cellValues">The list of values to append. Each value will be assigned per column</param>
    ''' <returns>this</returns>
    Private Function AppendRow(cellValues As IEnumerable(Of String)) As FormattedTableBuilder
        With Me._Builder
            'Make Value table adjustable
            Dim Values As List(Of String) = cellValues.ToList
            ' A row with no values writes no border and no line break.
            If (Values.Count = 0) Then Return Me
            AppendLeftSidedWhitespace()

            'Begin row
            .Append("|"c)
            For I As Integer = 0 To Me.Columns.Count - 1
                'No more cells remaining
                If (Not (Values.Count > I)) Then Exit For
                Try
                    'Get Column and it's corresponding cell value
                    Dim Column As TableColumn = Me.Columns(I)
                    Dim CellValue As String = Values(I)
                    Dim ColumnWidth As Integer = Column.Width
                    ' Widths under 3 are drawn as 3, which leaves room for one character between
                    ' the two padding spaces.
                    If (ColumnWidth < 3) Then ColumnWidth = 3
                    Dim RemainingWidth As Integer = ColumnWidth - 2

                    If (String.IsNullOrWhiteSpace(CellValue)) Then
                        ' Empty or whitespace-only values become ColumnWidth blanks, and the
                        ' original whitespace is not kept.
                        .Append(New String(" "c, ColumnWidth))
                        Continue For
                    End If

                    Dim Value As String = CellValue
                    If (CellValue.Length > RemainingWidth) Then
                        Value = Value.Substring(0, RemainingWidth)
                    End If

                    'Add value to the table
                    .Append(" "c)
                    .Append(Value)
                    Dim RemainingRowLength As Integer = RemainingWidth - Value.Length
                    ' The extra 1 is the padding space before the border, so each cell takes
                    ' exactly ColumnWidth characters: 1 + length + (ColumnWidth - 2 - length) + 1.
                    .Append(New String(" "c, RemainingRowLength + 1))
                Finally
                    .Append("|"c)
                End Try
            Next
            .AppendLine()
            Return Me
        End With
    End Function
    ''' <summary>
    ''' Calculates the table's full fixed width
    ''' </summary>
    ''' <returns>The table's total width</returns>
    Private Function CalculateWidth() As Integer
        ' Starts at 1 for the leading "|". Each column then adds its width plus 1 for its closing
        ' "|". Two autosized columns whose longest texts are 5 and 3 give 1 + 7 + 1 + 5 + 1 = 15,
        ' the length of each cell row and separator.
        Dim Total As Integer = 1
        Dim Columns As List(Of TableColumn) = Me.Columns
        Dim Rows As List(Of TableRow) = Me.Rows
        'Calculate autosizing columns
        For I As Integer = 0 To Columns.Count - 1

            Dim Column As TableColumn = Columns(I)
            If (Column.AutoSize) Then
                Dim LargestWidth As Integer = 0

                ' Header text counts only when HasHeaderRow is already set, so AddHeaderRow has to
                ' come before Build.
                If (HasHeaderRow) Then
                    Dim width As Integer = Column.Header.Length
                    If (width > LargestWidth) Then LargestWidth = width
                End If

                For Each Row As TableRow In Rows
                    ' Spanning rows never widen a column; their text is cut to the table width
                    ' instead.
                    If (Row.RowType = TableRow.TableRowType.SingleRowSpanningValue) Then Continue For
                    If (Not (Row.CellValues.Count > I)) Then Continue For
                    Dim CellValue As String = Row.CellValues(I)
                    Dim Width As Integer = CellValue.Length
                    If (Width > LargestWidth) Then LargestWidth = Width
                Next

                ' The 2 covers the padding space on each side of the longest text.
                Dim ColumnWidth As Integer = LargestWidth + 2
                Total += ColumnWidth
                ' Stored on the column so AppendRow pads cells to the width the separators were
                ' sized for. Build therefore calculates the width before writing any row.
                Column.Width = ColumnWidth

            Else
                Total += Column.Width
            End If
            Total += 1
        Next
        Return Total
    End Function
End Class

Public Class TableColumn
    Public ReadOnly Property Header As String = String.Empty
    Public ReadOnly Property PreferredWidth As Integer
    Public ReadOnly Property AutoSize As Boolean
    Public Property Width As Integer
    Public Sub New(Optional header As String = "", Optional preferredWidth As Integer = 20)
        Me.Header = header
        Me.PreferredWidth = preferredWidth
        ' Any negative preferred width turns on autosizing. The default of 20 gives a fixed
        ' column.
        If (preferredWidth < 0) Then Me.AutoSize = True
        ' 1 and 2 are raised to 3, while 0 and negative values are kept. A negative value is later
        ' overwritten by CalculateWidth because the column autosizes.
        Me.Width = If(0 >= preferredWidth OrElse preferredWidth >= 3, preferredWidth, 3)
    End Sub
End Class

Public Class TableRow
    Public Enum TableRowType As Integer
        ValuesForEachColumn
        SingleRowSpanningValue
    End Enum
    Public ReadOnly Property RowType As TableRowType
    Public ReadOnly Property RowSpanningValue As String = String.Empty
    Public ReadOnly Property TryCenter As Boolean
    Public ReadOnly Property CellValues As New List(Of String)
    ''' <summary>
    ''' Adds a row
    ''' </summary>
    ''' <param name="values">The values to place in each column</param>
    Public Sub New(values As IEnumerable(Of String))
        Me.CellValues.AddRange(values)
        Me.RowType = TableRowType.ValuesForEachColumn
    End Sub
    ''' <summary>
    ''' Adds a row
    ''' </summary>
    ''' <param name="value">The value to place in the row</param>
    ''' <param name="tryCenter">If the value should attempt to be centered</param>
    Public Sub New(value As String, Optional tryCenter As Boolean = True)
        Me._RowSpanningValue = value
        Me._TryCenter = tryCenter
        Me.RowType = TableRowType.SingleRowSpanningValue
    End Sub
End Class
