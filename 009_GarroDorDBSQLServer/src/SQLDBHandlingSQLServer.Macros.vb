' Reads macro templates, macros and one load-profile row from the configuration database into
' objects, and deletes templates or macros by name. Every method follows the same pattern: it gets
' its own connection from GetNewSqlConnection(DBConnectionType.Config, ...), runs one command and,
' for readers, maps each row while skipping DBNull columns. It then hands connection, command and
' reader to ReleaseSQLObjects in Finally. Exceptions are logged through LogError and not rethrown,
' so loaders return whatever was collected before the failure, while delete methods return -1.
' Macro and template text columns are stored encrypted and are decrypted while reading, using
' FullInitInfo.CryptPW.
Imports SiMon_Classes
Imports System.Collections.ObjectModel
Imports System.Data.SqlClient

Partial Public Class SQLDBHandlingSQLServer
    Inherits SIMON.SQLDBHandlingBase

    ''' <summary>
    ''' Returns the TLastgang row whose sName equals the argument. It returns Nothing when no row
    ''' matches or when the query fails before the first row is read. If several rows share the
    ''' name, the first one the reader yields wins.
    ''' </summary>
    Public Overrides Function LoadSingleLastgang(ByVal sname As String) As clsLastgang

        ' Every matching row is collected even though only the first is returned, so duplicates do
        ' not overwrite each other during the loop.
        Dim lastgang As New ObservableCollection(Of clsLastgang)

        Dim cmd As New SqlCommand
        Dim rdr As SqlDataReader = Nothing

        Try
            ' A fresh connection per call means none of these methods share connection state. Each
            ' one is released in the Finally block below.
            cmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            cmd.CommandText = "SELECT * FROM TLastgang WHERE sName=@sName ORDER BY sName"

            cmd.Parameters.Clear()
            ' Binding the name as a parameter keeps the caller's string out of the SQL text,
            ' including names containing quotes.
            cmd.Parameters.AddWithValue("@sName", sname)

            rdr = cmd.ExecuteReader()

            While rdr.Read

                Dim row As New clsLastgang

                ' ID is converted without a DBNull check, unlike the other columns, so every row
                ' is expected to carry one.
                row.ID = Convert.ToInt64(rdr("ID"))
                ' A NULL column leaves the corresponding property at whatever value a new
                ' clsLastgang starts with.
                If Not IsDBNull(rdr("sName")) Then row.SName = rdr("sName").ToString
                If Not IsDBNull(rdr("refSName")) Then row.RefSName = rdr("refSName").ToString
                If Not IsDBNull(rdr("bez")) Then row.Bez = rdr("bez").ToString
                If Not IsDBNull(rdr("calculations")) Then row.Calculations = rdr("calculations").ToString
                If Not IsDBNull(rdr("lastValueUpdate")) Then row.LastValueUpdate = Convert.ToDateTime(rdr("lastValueUpdate"))
                If Not IsDBNull(rdr("calcIntervalBegin")) Then row.CalcIntervalBegin = Convert.ToDateTime(rdr("calcIntervalBegin"))
                If Not IsDBNull(rdr("calcIntervalEnd")) Then row.CalcIntervalEnd = Convert.ToDateTime(rdr("calcIntervalEnd"))
                ' The stored number is cast straight to the enum. CType does not range-check, so
                ' an unknown value yields an enum value with no named member.
                If Not IsDBNull(rdr("calcMode")) Then row.CalcMode = CType(rdr("calcMode"), clsLastgang.CalculationMode)
                If Not IsDBNull(rdr("autoCalc")) Then row.AutoCalc = CType(rdr("autoCalc"), clsLastgang.AutoCalcType)

                lastgang.Add(row)

            End While

        Catch E As Exception
            ' Only logged; after an error mid-loop, rows already added remain and the first of
            ' them is still returned.
            LogError(E, True, False)
        Finally
            ' Runs on success and failure alike. The reader is still Nothing if ExecuteReader was
            ' never reached.
            ReleaseSQLObjects(cmd.Connection, cmd, rdr)
        End Try

        ' FirstOrDefault on an empty collection gives Nothing, which callers must handle.
        Return lastgang.FirstOrDefault

    End Function


    ''' <summary>
    ''' Loads every macro template, sorted by sName, with its macro text, XAML and up to ten
    ''' parameter names.
    ''' </summary>
    Public Overrides Function LoadMacroVorlagen() As ObservableCollection(Of clsMacroVorlage)

        Dim lMacroVorlagen As New ObservableCollection(Of clsMacroVorlage)

        Dim cmd As New SqlCommand
        Dim rdr As SqlDataReader = Nothing

        Try
            cmd.CommandText = "Select * FROM TMacroVorlagen ORDER BY sName"

            cmd.Parameters.Clear()

            ' The connection only has to be set before ExecuteReader, so its position after the
            ' command text does not matter.
            cmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            rdr = cmd.ExecuteReader

            While rdr.Read

                Dim macrovorlage As New clsMacroVorlage

                macrovorlage.ID = Convert.ToInt64(rdr("ID"))

                ' Both text columns are decrypted with the configured password. A decryption
                ' exception jumps to Catch, leaving only the templates read before that row in the
                ' result.
                If Not IsDBNull(rdr("MacroText")) Then macrovorlage.MacroText = BasicSiMonCrypt.DecryptWithParameters(rdr("MacroText").ToString(), FullInitInfo.CryptPW, Nothing)
                If Not IsDBNull(rdr("MacroXAML")) Then macrovorlage.MacroXAML = BasicSiMonCrypt.DecryptWithParameters(rdr("MacroXAML").ToString(), FullInitInfo.CryptPW, Nothing)
                If Not IsDBNull(rdr("sName")) Then macrovorlage.sName = rdr("sName").ToString()

                ' The ten parameter-name slots are copied as plain text. Unused slots stay unset
                ' when their column is NULL.
                If Not IsDBNull(rdr("paramName01")) Then macrovorlage.paramName01 = rdr("paramName01").ToString()
                If Not IsDBNull(rdr("paramName02")) Then macrovorlage.paramName02 = rdr("paramName02").ToString()
                If Not IsDBNull(rdr("paramName03")) Then macrovorlage.paramName03 = rdr("paramName03").ToString()
                If Not IsDBNull(rdr("paramName04")) Then macrovorlage.paramName04 = rdr("paramName04").ToString()
                If Not IsDBNull(rdr("paramName05")) Then macrovorlage.paramName05 = rdr("paramName05").ToString()
                If Not IsDBNull(rdr("paramName06")) Then macrovorlage.paramName06 = rdr("paramName06").ToString()
                If Not IsDBNull(rdr("paramName07")) Then macrovorlage.paramName07 = rdr("paramName07").ToString()
                If Not IsDBNull(rdr("paramName08")) Then macrovorlage.paramName08 = rdr("paramName08").ToString()
                If Not IsDBNull(rdr("paramName09")) Then macrovorlage.paramName09 = rdr("paramName09").ToString()
                If Not IsDBNull(rdr("paramName10")) Then macrovorlage.paramName10 = rdr("paramName10").ToString()

                lMacroVorlagen.Add(macrovorlage)

            End While
        Catch E As Exception
            LogError(E, True, False)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, rdr)
        End Try

        ' Empty when the table has no rows or the query failed before the first row.
        Return lMacroVorlagen

    End Function

    ''' <summary>
    ''' Loads macros with their text and parameter values. When nurAktiv is True, only rows with
    ''' istaktiv=1 are returned, sorted by sName. When it is False, all rows are returned and,
    ''' without ORDER BY, in no guaranteed order.
    ''' </summary>
    Public Overrides Function LoadMacros(ByVal nurAktiv As Boolean) As ObservableCollection(Of clsMacro)

        Dim lMacros As New ObservableCollection(Of clsMacro)

        Dim cmd As New SqlCommand
        Dim rdr As SqlDataReader = Nothing

        Try

            If nurAktiv = True Then
                cmd.CommandText = "Select * FROM TMacros where istaktiv=1 ORDER BY sName"
            Else
                cmd.CommandText = "Select * FROM TMacros"
            End If

            cmd.Parameters.Clear()

            cmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            rdr = cmd.ExecuteReader

            While rdr.Read

                ' The column names read below must all exist in TMacros. The reader throws for an
                ' unknown name, which aborts the load through Catch.
                Dim macro As New clsMacro

                macro.ID = Convert.ToInt64(rdr("ID"))
                ' refMacroVorlage holds the template reference as text; it is copied without
                ' looking up the template.
                If Not IsDBNull(rdr("refMacroVorlage")) Then macro.refMacroVorlage = rdr("refMacroVorlage").ToString()
                If Not IsDBNull(rdr("sName")) Then macro.sName = rdr("sName").ToString()
                ' The active filter above compares against 1, so only that stored value counts as
                ' active when nurAktiv is True.
                If Not IsDBNull(rdr("istAktiv")) Then macro.istAktiv = Convert.ToInt32(rdr("istAktiv"))
                ' Only MacroText is decrypted here; unlike templates, no XAML column is read for
                ' macros.
                If Not IsDBNull(rdr("MacroText")) Then macro.MacroText = BasicSiMonCrypt.DecryptWithParameters(rdr("MacroText").ToString(), FullInitInfo.CryptPW, Nothing)

                If Not IsDBNull(rdr("paramName01")) Then macro.paramName01 = rdr("paramName01").ToString()
                If Not IsDBNull(rdr("paramName02")) Then macro.paramName02 = rdr("paramName02").ToString()
                If Not IsDBNull(rdr("paramName03")) Then macro.paramName03 = rdr("paramName03").ToString()
                If Not IsDBNull(rdr("paramName04")) Then macro.paramName04 = rdr("paramName04").ToString()
                If Not IsDBNull(rdr("paramName05")) Then macro.paramName05 = rdr("paramName05").ToString()
                If Not IsDBNull(rdr("paramName06")) Then macro.paramName06 = rdr("paramName06").ToString()
                If Not IsDBNull(rdr("paramName07")) Then macro.paramName07 = rdr("paramName07").ToString()
                If Not IsDBNull(rdr("paramName08")) Then macro.paramName08 = rdr("paramName08").ToString()
                If Not IsDBNull(rdr("paramName09")) Then macro.paramName09 = rdr("paramName09").ToString()
                If Not IsDBNull(rdr("paramName10")) Then macro.paramName10 = rdr("paramName10").ToString()

                ' Twenty-five string, ten numeric and ten integer parameter slots follow. Each one
                ' is assigned only when its column is not NULL.
                If Not IsDBNull(rdr("StringParam01")) Then macro.StringParam01 = rdr("StringParam01").ToString()
                If Not IsDBNull(rdr("StringParam02")) Then macro.StringParam02 = rdr("StringParam02").ToString()
                If Not IsDBNull(rdr("StringParam03")) Then macro.StringParam03 = rdr("StringParam03").ToString()
                If Not IsDBNull(rdr("StringParam04")) Then macro.StringParam04 = rdr("StringParam04").ToString()
                If Not IsDBNull(rdr("StringParam05")) Then macro.StringParam05 = rdr("StringParam05").ToString()
                If Not IsDBNull(rdr("StringParam06")) Then macro.StringParam06 = rdr("StringParam06").ToString()
                If Not IsDBNull(rdr("StringParam07")) Then macro.StringParam07 = rdr("StringParam07").ToString()
                If Not IsDBNull(rdr("StringParam08")) Then macro.StringParam08 = rdr("StringParam08").ToString()
                If Not IsDBNull(rdr("StringParam09")) Then macro.StringParam09 = rdr("StringParam09").ToString()
                If Not IsDBNull(rdr("StringParam10")) Then macro.StringParam10 = rdr("StringParam10").ToString()
                If Not IsDBNull(rdr("StringParam11")) Then macro.StringParam11 = rdr("StringParam11").ToString()
                If Not IsDBNull(rdr("StringParam12")) Then macro.StringParam12 = rdr("StringParam12").ToString()
                If Not IsDBNull(rdr("StringParam13")) Then macro.StringParam13 = rdr("StringParam13").ToString()
                If Not IsDBNull(rdr("StringParam14")) Then macro.StringParam14 = rdr("StringParam14").ToString()
                If Not IsDBNull(rdr("StringParam15")) Then macro.StringParam15 = rdr("StringParam15").ToString()
                If Not IsDBNull(rdr("StringParam16")) Then macro.StringParam16 = rdr("StringParam16").ToString()
                If Not IsDBNull(rdr("StringParam17")) Then macro.StringParam17 = rdr("StringParam17").ToString()
                If Not IsDBNull(rdr("StringParam18")) Then macro.StringParam18 = rdr("StringParam18").ToString()
                If Not IsDBNull(rdr("StringParam19")) Then macro.StringParam19 = rdr("StringParam19").ToString()
                If Not IsDBNull(rdr("StringParam20")) Then macro.StringParam20 = rdr("StringParam20").ToString()
                If Not IsDBNull(rdr("StringParam21")) Then macro.StringParam21 = rdr("StringParam21").ToString()
                If Not IsDBNull(rdr("StringParam22")) Then macro.StringParam22 = rdr("StringParam22").ToString()
                If Not IsDBNull(rdr("StringParam23")) Then macro.StringParam23 = rdr("StringParam23").ToString()
                If Not IsDBNull(rdr("StringParam24")) Then macro.StringParam24 = rdr("StringParam24").ToString()
                If Not IsDBNull(rdr("StringParam25")) Then macro.StringParam25 = rdr("StringParam25").ToString()
                If Not IsDBNull(rdr("NumericParam01")) Then macro.NumericParam01 = Convert.ToDouble(rdr("NumericParam01"))
                If Not IsDBNull(rdr("NumericParam02")) Then macro.NumericParam02 = Convert.ToDouble(rdr("NumericParam02"))
                If Not IsDBNull(rdr("NumericParam03")) Then macro.NumericParam03 = Convert.ToDouble(rdr("NumericParam03"))
                If Not IsDBNull(rdr("NumericParam04")) Then macro.NumericParam04 = Convert.ToDouble(rdr("NumericParam04"))
                If Not IsDBNull(rdr("NumericParam05")) Then macro.NumericParam05 = Convert.ToDouble(rdr("NumericParam05"))
                If Not IsDBNull(rdr("NumericParam06")) Then macro.NumericParam06 = Convert.ToDouble(rdr("NumericParam06"))
                If Not IsDBNull(rdr("NumericParam07")) Then macro.NumericParam07 = Convert.ToDouble(rdr("NumericParam07"))
                If Not IsDBNull(rdr("NumericParam08")) Then macro.NumericParam08 = Convert.ToDouble(rdr("NumericParam08"))
                If Not IsDBNull(rdr("NumericParam09")) Then macro.NumericParam09 = Convert.ToDouble(rdr("NumericParam09"))
                If Not IsDBNull(rdr("NumericParam10")) Then macro.NumericParam10 = Convert.ToDouble(rdr("NumericParam10"))
                ' Integer slots are widened to Int64. A stored value with a fraction would be
                ' rounded by Convert.ToInt64, not truncated.
                If Not IsDBNull(rdr("IntParam01")) Then macro.IntParam01 = Convert.ToInt64(rdr("IntParam01"))
                If Not IsDBNull(rdr("IntParam02")) Then macro.IntParam02 = Convert.ToInt64(rdr("IntParam02"))
                If Not IsDBNull(rdr("IntParam03")) Then macro.IntParam03 = Convert.ToInt64(rdr("IntParam03"))
                If Not IsDBNull(rdr("IntParam04")) Then macro.IntParam04 = Convert.ToInt64(rdr("IntParam04"))
                If Not IsDBNull(rdr("IntParam05")) Then macro.IntParam05 = Convert.ToInt64(rdr("IntParam05"))
                If Not IsDBNull(rdr("IntParam06")) Then macro.IntParam06 = Convert.ToInt64(rdr("IntParam06"))
                If Not IsDBNull(rdr("IntParam07")) Then macro.IntParam07 = Convert.ToInt64(rdr("IntParam07"))
                If Not IsDBNull(rdr("IntParam08")) Then macro.IntParam08 = Convert.ToInt64(rdr("IntParam08"))
                If Not IsDBNull(rdr("IntParam09")) Then macro.IntParam09 = Convert.ToInt64(rdr("IntParam09"))
                If Not IsDBNull(rdr("IntParam10")) Then macro.IntParam10 = Convert.ToInt64(rdr("IntParam10"))

                lMacros.Add(macro)

            End While
        Catch E As Exception
            ' Logged and swallowed, so a partial or empty collection reaches the caller with no
            ' error signal.
            LogError(E, True, False)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, rdr)
        End Try

        Return lMacros

    End Function

    ''' <summary>
    ''' Deletes every template whose sName matches and returns the number of rows removed. It
    ''' returns 0 when none matched, more than 1 if names are duplicated, and -1 on error. Macros
    ''' whose refMacroVorlage points to the template are not touched.
    ''' </summary>
    Public Overrides Function LoescheMacroVorlage(ByVal sName As String) As Integer

        Dim AffectedRows As Integer

        Dim cmd As New SqlCommand

        Try
            cmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")

            cmd.Parameters.Clear()

            cmd.Parameters.AddWithValue("@sName", sName)

            ' The command text can be set after the parameters because nothing runs until
            ' ExecuteNonQuery.
            cmd.CommandText = "DELETE FROM TMacroVorlagen WHERE sName=@sName"
            AffectedRows = cmd.ExecuteNonQuery()
        Catch E As Exception
            LogError(E, True, False)
            ' -1 separates a failed delete from a successful one that matched no rows.
            AffectedRows = -1
        Finally
            ' No reader exists for a non-query, so Nothing is passed in its place.
            ReleaseSQLObjects(cmd.Connection, cmd, Nothing)
        End Try

        Return AffectedRows

    End Function

    ''' <summary>
    ''' Deletes every macro whose sName matches. The return value follows the same convention as
    ''' LoescheMacroVorlage: affected rows on success, -1 after a logged error.
    ''' </summary>
    Public Overrides Function LoescheMacro(ByVal sName As String) As Integer

        Dim AffectedRows As Integer

        Dim cmd As New SqlCommand

        Try
            cmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")

            cmd.Parameters.Clear()

            cmd.Parameters.AddWithValue("@sName", sName)

            cmd.CommandText = "DELETE FROM TMacros WHERE sName=@sName"
            AffectedRows = cmd.ExecuteNonQuery()
        Catch E As Exception
            LogError(E, True, False)
            ' Set in Catch so the value from a partly completed call is never returned as a
            ' success count.
            AffectedRows = -1
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, Nothing)
        End Try

        Return AffectedRows

    End Function

End Class
