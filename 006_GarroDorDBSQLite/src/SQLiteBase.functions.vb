' Saves and loads Lastgang records in table TLASTGANG and reads macro templates from
' TMACROVORLAGEN in the SQLite configuration database. Each method opens its own new connection
' through GetNewSqliteConnection with DBConnectionType.Config and runs one SQL statement. Read
' methods copy each row column by column into clsLastgang or clsMacroVorlage objects. A Finally
' block hands the connection, command and reader to ReleaseSqliteObjects. Exceptions are not
' passed to callers: they go to LogError, and the method returns whatever it has built so far or
' its default result.
Imports Microsoft.Data.Sqlite

Imports BasicSiMonCrypt

Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports System.Data.Common
Imports System.Security

Imports SiMon_Classes
Imports SIMON

Partial Public Class SQLDBHandlingSQLite
   Inherits SQLDBHandlingBase

#Region "Lastgang"

   ''' <summary>
   ''' Inserts when Lastgang.ID is zero or negative and otherwise updates the row whose sName
   ''' matches, not the row with that ID. Returns 0 for Nothing input, the new or existing ID on
   ''' success, and -1 on an exception or an update that changed no rows. Because the argument is
   ''' ByRef to a class instance, a successful insert also leaves the new key in the caller's
   ''' object.
   ''' </summary>
   Public Overrides Function schreibeLastgang(ByRef Lastgang As SiMon_Classes.clsLastgang) As Long
      If Lastgang Is Nothing Then Return 0

      ' -1 is the failure result, kept unless one of the two success branches below overwrites it.
      Dim id As Long = -1

      Dim sqliteCommand As New SqliteCommand

      Try
         sqliteCommand.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")

         sqliteCommand.Parameters.Clear()

         ' sName is absent from the UPDATE SET list because it is the match key, so changing SName
         ' on an existing record targets a different row instead of renaming this one.
         If Lastgang.ID <= 0 Then
            sqliteCommand.CommandText = String.Format("INSERT INTO {0} (sName,refSName,bez,calculations,lastValueUpdate,calcIntervalBegin,calcIntervalEnd,calcMode,autoCalc) VALUES (@sName,@refSName,@bez,@calculations,@lastValueUpdate,@calcIntervalBegin,@calcIntervalEnd,@calcMode,@autoCalc) returning ID", "TLASTGANG")
         Else
            sqliteCommand.CommandText = String.Format("UPDATE {0} SET refSName=@refSName,bez=@bez,calculations=@calculations,lastValueUpdate=@lastValueUpdate,calcIntervalBegin=@calcIntervalBegin,calcIntervalEnd=@calcIntervalEnd,calcMode=@calcMode,autoCalc=@autoCalc where sName=@sName", "TLASTGANG")
         End If

         ' Both statements receive the same nine parameters. In the UPDATE, @sName is used only in
         ' the WHERE clause.
         With sqliteCommand.Parameters
            .AddWithValue("@sName", Lastgang.SName)
            .AddWithValue("@refSName", Lastgang.RefSName)
            .AddWithValue("@bez", Lastgang.Bez)
            .AddWithValue("@calculations", Lastgang.Calculations)
            .AddWithValue("@lastValueUpdate", Lastgang.LastValueUpdate)
            .AddWithValue("@calcIntervalBegin", Lastgang.CalcIntervalBegin)
            .AddWithValue("@calcIntervalEnd", Lastgang.CalcIntervalEnd)
            .AddWithValue("@calcMode", Lastgang.CalcMode)
            .AddWithValue("@autoCalc", Lastgang.AutoCalc)
         End With

         If Lastgang.ID <= 0 Then
            ' Because of the RETURNING ID clause, ExecuteScalar yields the generated key. Example:
            ' a new record with ID 0 gets key 17 back, so Lastgang.ID becomes 17 and the method
            ' returns 17. If the insert throws, ID keeps its old value.
            Lastgang.ID = Convert.ToInt64(sqliteCommand.ExecuteScalar)
            id = Lastgang.ID
         Else
            ' Example: ID 5 with an sName that has no row gives result 0, so the method returns -1
            ' and no row is created.
            Dim result As Integer = sqliteCommand.ExecuteNonQuery()
            If result > 0 Then id = Lastgang.ID
         End If

      Catch ex As Exception
         LogError(ex, True, False)
      Finally
         ' No reader was opened on this path, so Nothing is passed for it.
         ReleaseSqliteObjects(sqliteCommand.Connection, sqliteCommand, Nothing)
      End Try

      Return id

   End Function

   ''' <summary>
   ''' Returns every TLASTGANG row ordered by sName. If an exception happens while reading, the rows
   ''' mapped before it are still returned.
   ''' </summary>
   Public Overrides Function LoadAllLastgaenge() As BlockingCollection(Of clsLastgang)
      Dim lstLastgaenge As New BlockingCollection(Of clsLastgang)

      Dim sqliteCommand As New SqliteCommand

      Dim sqliteDatareader As SqliteDataReader = Nothing

      Try
         sqliteCommand.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")

         sqliteCommand.CommandText = String.Format("SELECT * FROM {0} ORDER BY sName", "TLASTGANG")

         sqliteCommand.Parameters.Clear()

         sqliteDatareader = sqliteCommand.ExecuteReader()

         While (sqliteDatareader.Read())
            ' ID is converted without a DBNull check, so a NULL ID throws and ends the read. Every
            ' other column is guarded, and a NULL there leaves the clsLastgang default in place.
            Dim _Lastgang = New clsLastgang With {
               .ID = Convert.ToInt64(sqliteDatareader("ID"))
            }
            If Not IsDBNull(sqliteDatareader("sName")) Then _Lastgang.SName = sqliteDatareader("sName").ToString
            If Not IsDBNull(sqliteDatareader("refSName")) Then _Lastgang.RefSName = sqliteDatareader("refSName").ToString
            If Not IsDBNull(sqliteDatareader("bez")) Then _Lastgang.Bez = sqliteDatareader("bez").ToString
            If Not IsDBNull(sqliteDatareader("calculations")) Then _Lastgang.Calculations = sqliteDatareader("calculations").ToString
            If Not IsDBNull(sqliteDatareader("lastValueUpdate")) Then _Lastgang.LastValueUpdate = Convert.ToDateTime(sqliteDatareader("lastValueUpdate"))
            If Not IsDBNull(sqliteDatareader("calcIntervalBegin")) Then _Lastgang.CalcIntervalBegin = Convert.ToDateTime(sqliteDatareader("calcIntervalBegin"))
            If Not IsDBNull(sqliteDatareader("calcIntervalEnd")) Then _Lastgang.CalcIntervalEnd = Convert.ToDateTime(sqliteDatareader("calcIntervalEnd"))
            ' The stored integers are cast straight into the CalculationMode and AutoCalcType
            ' enums, and nothing checks them against the defined members.
            If Not IsDBNull(sqliteDatareader("calcMode")) Then _Lastgang.CalcMode = CType(sqliteDatareader("calcMode"), clsLastgang.CalculationMode)
            If Not IsDBNull(sqliteDatareader("autoCalc")) Then _Lastgang.AutoCalc = CType(sqliteDatareader("autoCalc"), clsLastgang.AutoCalcType)
            lstLastgaenge.Add(_Lastgang)
         End While
      Catch ex As Exception
         LogError(ex, True, False)
      Finally
         ReleaseSqliteObjects(sqliteCommand.Connection, sqliteCommand, sqliteDatareader)
      End Try

      Return lstLastgaenge

   End Function

   ''' <summary>
   ''' Filters by sName but still reads every matching row into a list. Only the first is returned,
   ''' or Nothing when no row matches or an error occurs before any row is mapped.
   ''' </summary>
   Public Overrides Function LoadSingleLastgang(sname As String) As clsLastgang
      Dim lstLastgaenge As New ObservableCollection(Of clsLastgang)

      Dim sqliteCommand As New SqliteCommand

      Dim sqliteDatareader As SqliteDataReader = Nothing

      Try
         sqliteCommand.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")

         sqliteCommand.CommandText = String.Format("SELECT * FROM {0} WHERE sName=@sName ORDER BY sName", "TLASTGANG")

         sqliteCommand.Parameters.Clear()
         sqliteCommand.Parameters.AddWithValue("@sName", sname)

         sqliteDatareader = sqliteCommand.ExecuteReader()

         While (sqliteDatareader.Read())
            Dim _Lastgang = New clsLastgang With {
               .ID = Convert.ToInt64(sqliteDatareader("ID"))
            }
            If Not IsDBNull(sqliteDatareader("sName")) Then _Lastgang.SName = sqliteDatareader("sName").ToString
            If Not IsDBNull(sqliteDatareader("refSName")) Then _Lastgang.RefSName = sqliteDatareader("refSName").ToString
            If Not IsDBNull(sqliteDatareader("bez")) Then _Lastgang.Bez = sqliteDatareader("bez").ToString
            If Not IsDBNull(sqliteDatareader("calculations")) Then _Lastgang.Calculations = sqliteDatareader("calculations").ToString
            If Not IsDBNull(sqliteDatareader("lastValueUpdate")) Then _Lastgang.LastValueUpdate = Convert.ToDateTime(sqliteDatareader("lastValueUpdate"))
            If Not IsDBNull(sqliteDatareader("calcIntervalBegin")) Then _Lastgang.CalcIntervalBegin = Convert.ToDateTime(sqliteDatareader("calcIntervalBegin"))
            If Not IsDBNull(sqliteDatareader("calcIntervalEnd")) Then _Lastgang.CalcIntervalEnd = Convert.ToDateTime(sqliteDatareader("calcIntervalEnd"))
            If Not IsDBNull(sqliteDatareader("calcMode")) Then _Lastgang.CalcMode = CType(sqliteDatareader("calcMode"), clsLastgang.CalculationMode)
            If Not IsDBNull(sqliteDatareader("autoCalc")) Then _Lastgang.AutoCalc = CType(sqliteDatareader("autoCalc"), clsLastgang.AutoCalcType)
            lstLastgaenge.Add(_Lastgang)
         End While

      Catch ex As Exception
         LogError(ex, True, False)
      Finally
         ReleaseSqliteObjects(sqliteCommand.Connection, sqliteCommand, sqliteDatareader)
      End Try

      ' FirstOrDefault returns Nothing for an empty list, so callers must expect Nothing both for
      ' an unknown sName and for a failed query.
      Return lstLastgaenge.FirstOrDefault()

   End Function

#End Region ' Lastgang

#Region "Macro-Vorlagen"

   ''' <summary>
   ''' Reads all macro templates ordered by sName. The connection is assigned after the command
   ''' text, which works because only ExecuteReader needs it.
   ''' </summary>
   Public Overrides Function LoadMacroVorlagen() As ObservableCollection(Of clsMacroVorlage)
      Dim lstMacroVorlagen As New ObservableCollection(Of clsMacroVorlage)

      Dim sqliteCommand As New SqliteCommand

      Dim sqliteDatareader As SqliteDataReader = Nothing

      Try

         sqliteCommand.CommandText = String.Format("Select * FROM {0} ORDER BY sName", "TMACROVORLAGEN")

         sqliteCommand.Parameters.Clear()
         sqliteCommand.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
         sqliteDatareader = sqliteCommand.ExecuteReader()

         While (sqliteDatareader.Read())

            Dim _MacroVorlage = New clsMacroVorlage With {
               .ID = Convert.ToInt64(sqliteDatareader("ID"))
            }
            If Not IsDBNull(sqliteDatareader("MacroText")) Then
               ' MacroText and MacroXAML are stored encrypted and are decrypted with
               ' FullInitInfo.CryptPW when loaded. sName and paramName01 to paramName10 are copied
               ' as plain text.
               _MacroVorlage.MacroText = DecryptWithParameters(sqliteDatareader("MacroText").ToString, FullInitInfo.CryptPW, Nothing)
            End If
            If Not IsDBNull(sqliteDatareader("MacroXAML")) Then _MacroVorlage.MacroXAML = DecryptWithParameters(sqliteDatareader("MacroXAML").ToString, FullInitInfo.CryptPW, Nothing)
            If Not IsDBNull(sqliteDatareader("sName")) Then _MacroVorlage.sName = sqliteDatareader("sName").ToString
            If Not IsDBNull(sqliteDatareader("paramName01")) Then _MacroVorlage.paramName01 = sqliteDatareader("paramName01").ToString
            If Not IsDBNull(sqliteDatareader("paramName02")) Then _MacroVorlage.paramName02 = sqliteDatareader("paramName02").ToString
            If Not IsDBNull(sqliteDatareader("paramName03")) Then _MacroVorlage.paramName03 = sqliteDatareader("paramName03").ToString
            If Not IsDBNull(sqliteDatareader("paramName04")) Then _MacroVorlage.paramName04 = sqliteDatareader("paramName04").ToString
            If Not IsDBNull(sqliteDatareader("paramName05")) Then _MacroVorlage.paramName05 = sqliteDatareader("paramName05").ToString
            If Not IsDBNull(sqliteDatareader("paramName06")) Then _MacroVorlage.paramName06 = sqliteDatareader("paramName06").ToString
            If Not IsDBNull(sqliteDatareader("paramName07")) Then _MacroVorlage.paramName07 = sqliteDatareader("paramName07").ToString
            If Not IsDBNull(sqliteDatareader("paramName08")) Then _MacroVorlage.paramName08 = sqliteDatareader("paramName08").ToString
            If Not IsDBNull(sqliteDatareader("paramName09")) Then _MacroVorlage.paramName09 = sqliteDatareader("paramName09").ToString
            If Not IsDBNull(sqliteDatareader("paramName10")) Then _MacroVorlage.paramName10 = sqliteDatareader("paramName10").ToString
            lstMacroVorlagen.Add(_MacroVorlage)
         End While
      Catch ex As Exception
         LogError(ex, True, False)
      Finally
         ReleaseSqliteObjects(sqliteCommand.Connection, sqliteCommand, sqliteDatareader)
      End Try

      ' As with the other loaders, an exception leaves a partially filled collection, which is
      ' returned without any sign that the read stopped early.
      Return lstMacroVorlagen

   End Function

#End Region ' Macro-Vorlagen

End Class
