' Stores macro definitions and mail-account settings in the SQLite configuration database. Each
' method binds every column as a named parameter and either inserts a row with "returning ID" or
' updates the row whose sName matches. The plain write methods pick INSERT or UPDATE from the
' object's ID. The import variants first try an UPDATE by sName and fall back to INSERT when no
' row changed, so they act as an upsert keyed on the name. All of them return affected rows (or
' 1/0 for an insert), or -1 after a logged exception, and copy any new database ID back into the
' passed object.
Imports SiMon_Classes
Imports SiMon_Classes.DB
Imports SiMon_Classes.DB.TMACROS.cTMACROS_V4_10_21
Imports Microsoft.Data.Sqlite
Imports System
Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.ComponentModel.Design
Imports System.Data.Common
Imports System.Linq
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports SiMon_Classes.DB.TCIPHER.cTCIPHER_V3_2_20
Imports SiMon_Classes.DB.TKENNWORT.cTKENNWORT_V4_10_21
Imports SiMon_Classes.DB.TMAIL.cTMAIL_V4_10_21
Imports SiMon_Classes.DB.TMESSZEIT
Imports SiMon_Classes.DB.TSOUNDS.cTSOUNDS_V4_10_21
Imports SiMon_Classes.DB.TUSER
Imports SiMon_Classes.DB.TVARIABLEN.cTVARIABLEN_V4_10_21
Imports SiMon_Classes.DB.TWEBSEITE
Imports SiMon_Classes.DB.THISTORY.cTHISTORY_V4_10_23
Imports SiMon_Classes.DB.TFEHLERLISTE.cTFEHLERLISTE_V4_10_21
Imports SiMon_Classes.DB.TLogHistory.cTLOGHISTORY_V4_11_02
Imports SiMon_Classes.DB.TDATAKONFIGS.cTDATAKONFIGS_V4_10_22
Imports SiMon_Classes.DB.TDATAWERTE.cTDATAWERTE_V4_10_21
Imports SiMon_Classes.DB.TMacroExecHistory.cTMACROEXECHISTORY_V4_11_02

Imports System.Security.Cryptography
Imports SIMON
Imports SiMon_Classes.DB.TMacroVorlagen.cTMacroVorlagen_V4_11_02

Partial Public Class SQLDBHandlingSQLite
    Inherits SQLDBHandlingBase

    ''' <summary>
    ''' Saves one macro. ID &lt;= 0 means the macro has not been stored yet, so it is inserted and
    ''' the new ID is written back to Macro.ID. Otherwise the row is updated. Returns 1 or 0 for an
    ''' insert, the affected row count for an update, and -1 when any step throws.
    ''' </summary>
    Public Overrides Function schreibeMacro(Macro As clsMacro) As Integer
        ' The command is created outside the Try so the Finally block can always reach it and its
        ' connection for release.
        Dim DBCommand As New SqliteCommand


        Try
            ' Each call opens its own Config connection, and the Finally block releases it again,
            ' so nothing stays open between calls.
            DBCommand.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")

            ' The ID decides the statement. For example, a macro built in memory with ID 0 takes
            ' the INSERT branch, while one loaded with ID 12 takes the UPDATE branch.
            If Macro.ID <= 0 Then
                ' The column list and the VALUES list must name the same fields. "returning ID"
                ' makes the INSERT yield the new row's ID as a scalar, which is read further down.
                DBCommand.CommandText = String.Format("INSERT INTO {0} (sName,refMacroVorlage,istAktiv,MacroText", "TMACROS") &
                                      ",paramName01,paramName02,paramName03,paramName04,paramName05,paramName06,paramName07,paramName08,paramName09,paramName10" &
                                      ",StringParam01,StringParam02,StringParam03,StringParam04,StringParam05,StringParam06,StringParam07,StringParam08,StringParam09,StringParam10" &
                                      ",StringParam11,StringParam12,StringParam13,StringParam14,StringParam15,StringParam16,StringParam17,StringParam18,StringParam19,StringParam20" &
                                      ",StringParam21,StringParam22,StringParam23,StringParam24,StringParam25" &
                                      ",NumericParam01,NumericParam02,NumericParam03,NumericParam04,NumericParam05,NumericParam06,NumericParam07,NumericParam08,NumericParam09,NumericParam10" &
                                      ",IntParam01,IntParam02,IntParam03,IntParam04,IntParam05,IntParam06,IntParam07,IntParam08,IntParam09,IntParam10" &
                                      ") VALUES (@sName,@refMacroVorlage,@istAktiv,@MacroText" &
                                      ",@paramName01,@paramName02,@paramName03,@paramName04,@paramName05,@paramName06,@paramName07,@paramName08,@paramName09,@paramName10" &
                                      ",@StringParam01,@StringParam02,@StringParam03,@StringParam04,@StringParam05,@StringParam06,@StringParam07,@StringParam08,@StringParam09,@StringParam10" &
                                      ",@StringParam11,@StringParam12,@StringParam13,@StringParam14,@StringParam15,@StringParam16,@StringParam17,@StringParam18,@StringParam19,@StringParam20" &
                                      ",@StringParam21,@StringParam22,@StringParam23,@StringParam24,@StringParam25" &
                                      ",@NumericParam01,@NumericParam02,@NumericParam03,@NumericParam04,@NumericParam05,@NumericParam06,@NumericParam07,@NumericParam08,@NumericParam09,@NumericParam10" &
                                      ",@IntParam01,@IntParam02,@IntParam03,@IntParam04,@IntParam05,@IntParam06,@IntParam07,@IntParam08,@IntParam09,@IntParam10" &
                                      ") returning ID"

            Else
                ' The UPDATE sets every column except sName and finds the row by sName, not by ID.
                ' The stored row is therefore located by the macro's current name, and a changed
                ' name in the object will not rename an existing row.
                DBCommand.CommandText = String.Format("UPDATE {0} Set refMacroVorlage=@refMacroVorlage,istAktiv=@istAktiv,MacroText=@MacroText", "TMACROS") &
                                      ",paramName01=@paramName01,paramName02=@paramName02,paramName03=@paramName03,paramName04=@paramName04,paramName05=@paramName05,paramName06=@paramName06,paramName07=@paramName07,paramName08=@paramName08,paramName09=@paramName09,paramName10=@paramName10" &
                                      ",StringParam01=@StringParam01,StringParam02=@StringParam02,StringParam03=@StringParam03,StringParam04=@StringParam04,StringParam05=@StringParam05,StringParam06=@StringParam06,StringParam07=@StringParam07,StringParam08=@StringParam08,StringParam09=@StringParam09,StringParam10=@StringParam10" &
                                      ",StringParam11=@StringParam11,StringParam12=@StringParam12,StringParam13=@StringParam13,StringParam14=@StringParam14,StringParam15=@StringParam15,StringParam16=@StringParam16,StringParam17=@StringParam17,StringParam18=@StringParam18,StringParam19=@StringParam19,StringParam20=@StringParam20" &
                                      ",StringParam21=@StringParam21,StringParam22=@StringParam22,StringParam23=@StringParam23,StringParam24=@StringParam24,StringParam25=@StringParam25" &
                                      ",NumericParam01=@NumericParam01,NumericParam02=@NumericParam02,NumericParam03=@NumericParam03,NumericParam04=@NumericParam04,NumericParam05=@NumericParam05,NumericParam06=@NumericParam06,NumericParam07=@NumericParam07,NumericParam08=@NumericParam08,NumericParam09=@NumericParam09,NumericParam10=@NumericParam10" &
                                      ",IntParam01=@IntParam01,IntParam02=@IntParam02,IntParam03=@IntParam03,IntParam04=@IntParam04,IntParam05=@IntParam05,IntParam06=@IntParam06,IntParam07=@IntParam07,IntParam08=@IntParam08,IntParam09=@IntParam09,IntParam10=@IntParam10" &
                                      " where sName=@sName"
            End If

            ' One parameter set serves both statements, so every placeholder in the INSERT and the
            ' UPDATE must be bound here. Adding a column means editing both SQL texts and this
            ' list together.
            DBCommand.Parameters.Clear()
            DBCommand.Parameters.AddWithValue("@sName", Macro.sName)
            DBCommand.Parameters.AddWithValue("@refMacroVorlage", Macro.refMacroVorlage)
            DBCommand.Parameters.AddWithValue("@istAktiv", Macro.istAktiv)
            ' MacroText is encrypted with FullInitInfo.CryptPW before storage, so the column never
            ' holds the plain macro text. Code that reads it back must decrypt with the same
            ' password.
            DBCommand.Parameters.AddWithValue("@MacroText", BasicSiMonCrypt.EncryptWithParameters(Macro.MacroText, FullInitInfo.CryptPW, Nothing))


            ' The ten parameter-name slots are stored as they are, without encryption.
            DBCommand.Parameters.AddWithValue("@paramName01", Macro.paramName01)
            DBCommand.Parameters.AddWithValue("@paramName02", Macro.paramName02)
            DBCommand.Parameters.AddWithValue("@paramName03", Macro.paramName03)
            DBCommand.Parameters.AddWithValue("@paramName04", Macro.paramName04)
            DBCommand.Parameters.AddWithValue("@paramName05", Macro.paramName05)
            DBCommand.Parameters.AddWithValue("@paramName06", Macro.paramName06)
            DBCommand.Parameters.AddWithValue("@paramName07", Macro.paramName07)
            DBCommand.Parameters.AddWithValue("@paramName08", Macro.paramName08)
            DBCommand.Parameters.AddWithValue("@paramName09", Macro.paramName09)
            DBCommand.Parameters.AddWithValue("@paramName10", Macro.paramName10)

            ' The value slots follow: 25 string, 10 numeric and 10 integer fields, each bound by a
            ' name that matches its column.
            DBCommand.Parameters.AddWithValue("@StringParam01", Macro.StringParam01)
            DBCommand.Parameters.AddWithValue("@StringParam02", Macro.StringParam02)
            DBCommand.Parameters.AddWithValue("@StringParam03", Macro.StringParam03)
            DBCommand.Parameters.AddWithValue("@StringParam04", Macro.StringParam04)
            DBCommand.Parameters.AddWithValue("@StringParam05", Macro.StringParam05)
            DBCommand.Parameters.AddWithValue("@StringParam06", Macro.StringParam06)
            DBCommand.Parameters.AddWithValue("@StringParam07", Macro.StringParam07)
            DBCommand.Parameters.AddWithValue("@StringParam08", Macro.StringParam08)
            DBCommand.Parameters.AddWithValue("@StringParam09", Macro.StringParam09)
            DBCommand.Parameters.AddWithValue("@StringParam10", Macro.StringParam10)
            DBCommand.Parameters.AddWithValue("@StringParam11", Macro.StringParam11)
            DBCommand.Parameters.AddWithValue("@StringParam12", Macro.StringParam12)
            DBCommand.Parameters.AddWithValue("@StringParam13", Macro.StringParam13)
            DBCommand.Parameters.AddWithValue("@StringParam14", Macro.StringParam14)
            DBCommand.Parameters.AddWithValue("@StringParam15", Macro.StringParam15)
            DBCommand.Parameters.AddWithValue("@StringParam16", Macro.StringParam16)
            DBCommand.Parameters.AddWithValue("@StringParam17", Macro.StringParam17)
            DBCommand.Parameters.AddWithValue("@StringParam18", Macro.StringParam18)
            DBCommand.Parameters.AddWithValue("@StringParam19", Macro.StringParam19)
            DBCommand.Parameters.AddWithValue("@StringParam20", Macro.StringParam20)
            DBCommand.Parameters.AddWithValue("@StringParam21", Macro.StringParam21)
            DBCommand.Parameters.AddWithValue("@StringParam22", Macro.StringParam22)
            DBCommand.Parameters.AddWithValue("@StringParam23", Macro.StringParam23)
            DBCommand.Parameters.AddWithValue("@StringParam24", Macro.StringParam24)
            DBCommand.Parameters.AddWithValue("@StringParam25", Macro.StringParam25)
            DBCommand.Parameters.AddWithValue("@NumericParam01", Macro.NumericParam01)
            DBCommand.Parameters.AddWithValue("@NumericParam02", Macro.NumericParam02)
            DBCommand.Parameters.AddWithValue("@NumericParam03", Macro.NumericParam03)
            DBCommand.Parameters.AddWithValue("@NumericParam04", Macro.NumericParam04)
            DBCommand.Parameters.AddWithValue("@NumericParam05", Macro.NumericParam05)
            DBCommand.Parameters.AddWithValue("@NumericParam06", Macro.NumericParam06)
            DBCommand.Parameters.AddWithValue("@NumericParam07", Macro.NumericParam07)
            DBCommand.Parameters.AddWithValue("@NumericParam08", Macro.NumericParam08)
            DBCommand.Parameters.AddWithValue("@NumericParam09", Macro.NumericParam09)
            DBCommand.Parameters.AddWithValue("@NumericParam10", Macro.NumericParam10)
            DBCommand.Parameters.AddWithValue("@IntParam01", Macro.IntParam01)
            DBCommand.Parameters.AddWithValue("@IntParam02", Macro.IntParam02)
            DBCommand.Parameters.AddWithValue("@IntParam03", Macro.IntParam03)
            DBCommand.Parameters.AddWithValue("@IntParam04", Macro.IntParam04)
            DBCommand.Parameters.AddWithValue("@IntParam05", Macro.IntParam05)
            DBCommand.Parameters.AddWithValue("@IntParam06", Macro.IntParam06)
            DBCommand.Parameters.AddWithValue("@IntParam07", Macro.IntParam07)
            DBCommand.Parameters.AddWithValue("@IntParam08", Macro.IntParam08)
            DBCommand.Parameters.AddWithValue("@IntParam09", Macro.IntParam09)
            DBCommand.Parameters.AddWithValue("@IntParam10", Macro.IntParam10)

            ' The same ID test as above is repeated, because the branch now decides how the result
            ' is read: a scalar for the INSERT, a row count for the UPDATE.
            If Macro.ID <= 0 Then
                ' The scalar is the ID from "returning ID". If no value comes back,
                ' Convert.ToInt64(Nothing) gives 0, so the method returns 0 rather than failing. A
                ' DBNull would throw and lead to -1.
                Dim macroID As Long = Convert.ToInt64(DBCommand.NullsAsDBNull.ExecuteScalar())
                ' Writing the ID back means a second call with the same object goes down the
                ' UPDATE branch instead of inserting a duplicate.
                Macro.ID = macroID

                ' Worked case: the INSERT returns 17, so Macro.ID becomes 17 and the method
                ' returns 1. A returned 0 leaves Macro.ID at 0 and returns 0.
                Return If(macroID > 0, 1, 0)
            Else
                ' Returns how many rows had a matching sName. It is 0 when no row has that name,
                ' because the UPDATE never inserts.
                Return DBCommand.NullsAsDBNull.ExecuteNonQuery()
            End If


        Catch ex As Exception
            ' -1 separates a thrown error from the 0 that means "nothing written".
            LogError(ex, True, False)
            Return -1
        Finally
            ' Runs on success and on failure alike, releasing the connection opened above together
            ' with the command.
            ReleaseSqliteObjects(DBCommand.Connection, DBCommand, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Import path for macros. It ignores Macro.ID when choosing the statement: it updates by sName
    ''' first and inserts only when no row matched. A caller may pass an open connection, for
    ''' example to write many macros over one connection. That connection is used as is and is not
    ''' released here.
    ''' </summary>
    Public Overrides Function schreibeMacroForImport(Macro As clsMacro, Optional DBConn As System.Data.Common.DbConnection = Nothing) As Integer
        Dim DBCommand As New SqliteCommand


        Try
            ' The passed DbConnection is cast directly to SqliteConnection, so it must be a SQLite
            ' connection or the cast throws and the method returns -1.
            If DBConn Is Nothing Then DBCommand.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "") Else DBCommand.Connection = DirectCast(DBConn, SqliteConnection)

            ' The UPDATE goes first. Its affected-row count decides whether the INSERT is needed.
            DBCommand.CommandText = String.Format("UPDATE {0} Set refMacroVorlage=@refMacroVorlage,istAktiv=@istAktiv,MacroText=@MacroText", "TMACROS") &
                                      ",paramName01=@paramName01,paramName02=@paramName02,paramName03=@paramName03,paramName04=@paramName04,paramName05=@paramName05,paramName06=@paramName06,paramName07=@paramName07,paramName08=@paramName08,paramName09=@paramName09,paramName10=@paramName10" &
                                      ",StringParam01=@StringParam01,StringParam02=@StringParam02,StringParam03=@StringParam03,StringParam04=@StringParam04,StringParam05=@StringParam05,StringParam06=@StringParam06,StringParam07=@StringParam07,StringParam08=@StringParam08,StringParam09=@StringParam09,StringParam10=@StringParam10" &
                                      ",StringParam11=@StringParam11,StringParam12=@StringParam12,StringParam13=@StringParam13,StringParam14=@StringParam14,StringParam15=@StringParam15,StringParam16=@StringParam16,StringParam17=@StringParam17,StringParam18=@StringParam18,StringParam19=@StringParam19,StringParam20=@StringParam20" &
                                      ",StringParam21=@StringParam21,StringParam22=@StringParam22,StringParam23=@StringParam23,StringParam24=@StringParam24,StringParam25=@StringParam25" &
                                      ",NumericParam01=@NumericParam01,NumericParam02=@NumericParam02,NumericParam03=@NumericParam03,NumericParam04=@NumericParam04,NumericParam05=@NumericParam05,NumericParam06=@NumericParam06,NumericParam07=@NumericParam07,NumericParam08=@NumericParam08,NumericParam09=@NumericParam09,NumericParam10=@NumericParam10" &
                                      ",IntParam01=@IntParam01,IntParam02=@IntParam02,IntParam03=@IntParam03,IntParam04=@IntParam04,IntParam05=@IntParam05,IntParam06=@IntParam06,IntParam07=@IntParam07,IntParam08=@IntParam08,IntParam09=@IntParam09,IntParam10=@IntParam10" &
                                      " where sName=@sName"

            ' These bindings are reused unchanged by the fallback INSERT, which uses the same
            ' parameter names.
            DBCommand.Parameters.Clear()
            DBCommand.Parameters.AddWithValue("@sName", Macro.sName)
            DBCommand.Parameters.AddWithValue("@refMacroVorlage", Macro.refMacroVorlage)
            DBCommand.Parameters.AddWithValue("@istAktiv", Macro.istAktiv)
            ' Encrypted the same way as in schreibeMacro, so imported and edited macros are stored
            ' in one format.
            DBCommand.Parameters.AddWithValue("@MacroText", BasicSiMonCrypt.EncryptWithParameters(Macro.MacroText, FullInitInfo.CryptPW, Nothing))


            DBCommand.Parameters.AddWithValue("@paramName01", Macro.paramName01)
            DBCommand.Parameters.AddWithValue("@paramName02", Macro.paramName02)
            DBCommand.Parameters.AddWithValue("@paramName03", Macro.paramName03)
            DBCommand.Parameters.AddWithValue("@paramName04", Macro.paramName04)
            DBCommand.Parameters.AddWithValue("@paramName05", Macro.paramName05)
            DBCommand.Parameters.AddWithValue("@paramName06", Macro.paramName06)
            DBCommand.Parameters.AddWithValue("@paramName07", Macro.paramName07)
            DBCommand.Parameters.AddWithValue("@paramName08", Macro.paramName08)
            DBCommand.Parameters.AddWithValue("@paramName09", Macro.paramName09)
            DBCommand.Parameters.AddWithValue("@paramName10", Macro.paramName10)

            DBCommand.Parameters.AddWithValue("@StringParam01", Macro.StringParam01)
            DBCommand.Parameters.AddWithValue("@StringParam02", Macro.StringParam02)
            DBCommand.Parameters.AddWithValue("@StringParam03", Macro.StringParam03)
            DBCommand.Parameters.AddWithValue("@StringParam04", Macro.StringParam04)
            DBCommand.Parameters.AddWithValue("@StringParam05", Macro.StringParam05)
            DBCommand.Parameters.AddWithValue("@StringParam06", Macro.StringParam06)
            DBCommand.Parameters.AddWithValue("@StringParam07", Macro.StringParam07)
            DBCommand.Parameters.AddWithValue("@StringParam08", Macro.StringParam08)
            DBCommand.Parameters.AddWithValue("@StringParam09", Macro.StringParam09)
            DBCommand.Parameters.AddWithValue("@StringParam10", Macro.StringParam10)
            DBCommand.Parameters.AddWithValue("@StringParam11", Macro.StringParam11)
            DBCommand.Parameters.AddWithValue("@StringParam12", Macro.StringParam12)
            DBCommand.Parameters.AddWithValue("@StringParam13", Macro.StringParam13)
            DBCommand.Parameters.AddWithValue("@StringParam14", Macro.StringParam14)
            DBCommand.Parameters.AddWithValue("@StringParam15", Macro.StringParam15)
            DBCommand.Parameters.AddWithValue("@StringParam16", Macro.StringParam16)
            DBCommand.Parameters.AddWithValue("@StringParam17", Macro.StringParam17)
            DBCommand.Parameters.AddWithValue("@StringParam18", Macro.StringParam18)
            DBCommand.Parameters.AddWithValue("@StringParam19", Macro.StringParam19)
            DBCommand.Parameters.AddWithValue("@StringParam20", Macro.StringParam20)
            DBCommand.Parameters.AddWithValue("@StringParam21", Macro.StringParam21)
            DBCommand.Parameters.AddWithValue("@StringParam22", Macro.StringParam22)
            DBCommand.Parameters.AddWithValue("@StringParam23", Macro.StringParam23)
            DBCommand.Parameters.AddWithValue("@StringParam24", Macro.StringParam24)
            DBCommand.Parameters.AddWithValue("@StringParam25", Macro.StringParam25)
            DBCommand.Parameters.AddWithValue("@NumericParam01", Macro.NumericParam01)
            DBCommand.Parameters.AddWithValue("@NumericParam02", Macro.NumericParam02)
            DBCommand.Parameters.AddWithValue("@NumericParam03", Macro.NumericParam03)
            DBCommand.Parameters.AddWithValue("@NumericParam04", Macro.NumericParam04)
            DBCommand.Parameters.AddWithValue("@NumericParam05", Macro.NumericParam05)
            DBCommand.Parameters.AddWithValue("@NumericParam06", Macro.NumericParam06)
            DBCommand.Parameters.AddWithValue("@NumericParam07", Macro.NumericParam07)
            DBCommand.Parameters.AddWithValue("@NumericParam08", Macro.NumericParam08)
            DBCommand.Parameters.AddWithValue("@NumericParam09", Macro.NumericParam09)
            DBCommand.Parameters.AddWithValue("@NumericParam10", Macro.NumericParam10)
            DBCommand.Parameters.AddWithValue("@IntParam01", Macro.IntParam01)
            DBCommand.Parameters.AddWithValue("@IntParam02", Macro.IntParam02)
            DBCommand.Parameters.AddWithValue("@IntParam03", Macro.IntParam03)
            DBCommand.Parameters.AddWithValue("@IntParam04", Macro.IntParam04)
            DBCommand.Parameters.AddWithValue("@IntParam05", Macro.IntParam05)
            DBCommand.Parameters.AddWithValue("@IntParam06", Macro.IntParam06)
            DBCommand.Parameters.AddWithValue("@IntParam07", Macro.IntParam07)
            DBCommand.Parameters.AddWithValue("@IntParam08", Macro.IntParam08)
            DBCommand.Parameters.AddWithValue("@IntParam09", Macro.IntParam09)
            DBCommand.Parameters.AddWithValue("@IntParam10", Macro.IntParam10)


            ' Counts the rows whose sName already existed. A non-zero result ends the method with
            ' that count.
            Dim nbRows As Integer = DBCommand.NullsAsDBNull.ExecuteNonQuery()

            ' Worked case: importing "Pumpe1" when no such row exists gives 0 from the UPDATE. The
            ' INSERT then returns, say, 5, so Macro.ID becomes 5 and the method returns 1.
            If nbRows = 0 Then
                ' The table name is spelled TMacros here and TMACROS elsewhere. SQLite matches
                ' table names without regard to case, so both refer to the same table.
                DBCommand.CommandText = "INSERT INTO TMacros (sName,refMacroVorlage,istAktiv,MacroText,paramName01,paramName02,paramName03,paramName04,paramName05,paramName06,paramName07,paramName08,paramName09,paramName10,StringParam01,StringParam02,StringParam03,StringParam04,StringParam05,StringParam06,StringParam07,StringParam08,StringParam09,StringParam10,StringParam11,StringParam12,StringParam13,StringParam14,StringParam15,StringParam16,StringParam17,StringParam18,StringParam19,StringParam20,StringParam21,StringParam22,StringParam23,StringParam24,StringParam25,NumericParam01,NumericParam02,NumericParam03,NumericParam04,NumericParam05,NumericParam06,NumericParam07,NumericParam08,NumericParam09,NumericParam10,IntParam01,IntParam02,IntParam03,IntParam04,IntParam05,IntParam06,IntParam07,IntParam08,IntParam09,IntParam10) VALUES (@sName,@refMacroVorlage,@istAktiv,@MacroText,@paramName01,@paramName02,@paramName03,@paramName04,@paramName05,@paramName06,@paramName07,@paramName08,@paramName09,@paramName10,@StringParam01,@StringParam02,@StringParam03,@StringParam04,@StringParam05,@StringParam06,@StringParam07,@StringParam08,@StringParam09,@StringParam10,@StringParam11,@StringParam12,@StringParam13,@StringParam14,@StringParam15,@StringParam16,@StringParam17,@StringParam18,@StringParam19,@StringParam20,@StringParam21,@StringParam22,@StringParam23,@StringParam24,@StringParam25,@NumericParam01,@NumericParam02,@NumericParam03,@NumericParam04,@NumericParam05,@NumericParam06,@NumericParam07,@NumericParam08,@NumericParam09,@NumericParam10,@IntParam01,@IntParam02,@IntParam03,@IntParam04,@IntParam05,@IntParam06,@IntParam07,@IntParam08,@IntParam09,@IntParam10) returning ID"

                ' As in schreibeMacro, a missing scalar converts to 0, and that yields a result of
                ' 0.
                Dim macroID As Long = Convert.ToInt64(DBCommand.NullsAsDBNull.ExecuteScalar())
                Macro.ID = macroID

                nbRows = If(macroID > 0, 1, 0)
            End If

            ' The value is either the UPDATE's row count or the 1/0 success flag from the INSERT.
            Return nbRows


        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ' The connection is released only if this method opened it. A caller-supplied
            ' connection stays open and remains the caller's to close.
            If DBConn Is Nothing Then
                ReleaseSqliteObjects(DBCommand.Connection, DBCommand, Nothing)
            Else
                ' Only the command is disposed here, so the caller can keep using its connection
                ' for further imports.
                ReleaseSqliteObjects(Nothing, DBCommand, Nothing)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Deletes mail settings by name from TMAILING. Returns the number of rows removed: 0 if the
    ''' name is unknown, -1 on error.
    ''' </summary>
    Public Overrides Function LoescheMail(sName As String) As Integer
        Dim DBCommand As New SqliteCommand

        Try
            DBCommand.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")

            DBCommand.Parameters.Clear()
            ' Binding before setting CommandText is fine, because parameters only need to be
            ' present when the command runs.
            DBCommand.Parameters.AddWithValue("@sName", sName)
            DBCommand.CommandText = String.Format("DELETE FROM {0} WHERE sName=@sName", "TMAILING")

            ' Unlike the macro methods, the mail methods execute the command directly, without
            ' going through NullsAsDBNull.
            Return DBCommand.ExecuteNonQuery()


        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSqliteObjects(DBCommand.Connection, DBCommand, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Saves one mail account, choosing INSERT or UPDATE from Mail.ID as schreibeMacro does. For
    ''' new accounts whose name starts with "!", it first creates three string data-configs tied to
    ''' the name.
    ''' </summary>
    Public Overrides Function schreibeMail(Mail As clsMail) As Integer
        Dim DBCommand As New SqliteCommand

        Try
            DBCommand.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")

            ' ID <= 0 marks a new account. Only new accounts get the "!" handling below.
            If Mail.ID <= 0 Then
                ' Worked case: "!Alarm" is stored as "Alarm" and creates the configs
                ' "AlarmSender", "AlarmBetreff" and "AlarmText". Any further "!" is removed only
                ' from the config names. For example, "!A!B" is stored as "A!B" but creates
                ' "ABSender".
                If Mail.sName.StartsWith("!"c) Then
                    ' This changes the caller's Mail object. The stripped name is the one bound to
                    ' @sName for the INSERT below.
                    Mail.sName = Mail.sName.Remove(0, 1)
                    ' The three configs share the same settings: string type and history 1. They
                    ' are written before the mail INSERT and on their own, so they remain even if
                    ' that INSERT later fails.
                    WriteDataKonfigs(enumDKWriteType.upsertWithoutLastValues.GetDKWriteInput(), (New clsDataKonfig With {.sName = Mail.sName.Replace("!", "") & "Sender", .bez = Mail.sName.Replace("!", "") & "Sender", .valuetyp = clsDataKonfig.DataKonfigTyp._String, .history = 1}).ToList())
                    WriteDataKonfigs(enumDKWriteType.upsertWithoutLastValues.GetDKWriteInput(), (New clsDataKonfig With {.sName = Mail.sName.Replace("!", "") & "Betreff", .bez = Mail.sName.Replace("!", "") & "Betreff", .valuetyp = clsDataKonfig.DataKonfigTyp._String, .history = 1}).ToList())
                    WriteDataKonfigs(enumDKWriteType.upsertWithoutLastValues.GetDKWriteInput(), (New clsDataKonfig With {.sName = Mail.sName.Replace("!", "") & "Text", .bez = Mail.sName.Replace("!", "") & "Text", .valuetyp = clsDataKonfig.DataKonfigTyp._String, .history = 1}).ToList())
                End If
                ' The new account's ID comes back through "returning ID", as in the macro INSERT.
                DBCommand.CommandText = String.Format("INSERT INTO {0} (sName,Server,Username,Passwort,SSL,Port) VALUES (@sName,@Server,@Username,@Passwort,@SSL,@Port) returning ID", "TMAILING")
            Else
                ' Finds the row by sName and leaves the name unchanged, so an existing account
                ' must keep its stored name to be updated.
                DBCommand.CommandText = String.Format("UPDATE {0} Set Server=@Server,Username=@Username,Passwort=@Passwort,SSL=@SSL,Port=@Port where sName=@sName", "TMAILING")
            End If

            DBCommand.Parameters.Clear()
            DBCommand.Parameters.AddWithValue("@sName", Mail.sName)
            DBCommand.Parameters.AddWithValue("@Server", Mail.Server)
            DBCommand.Parameters.AddWithValue("@Username", Mail.Username)
            ' The password is bound as given. Unlike MacroText, it is not passed through the
            ' encryption call here.
            DBCommand.Parameters.AddWithValue("@Passwort", Mail.Passwort)
            DBCommand.Parameters.AddWithValue("@SSL", Mail.SSL)
            DBCommand.Parameters.AddWithValue("@Port", Mail.Port)

            If Mail.ID <= 0 Then
                ' A missing scalar converts to 0, which gives the result 0. The new ID is copied
                ' into Mail.ID so later saves of this object update the row instead.
                Dim MailID As Long = Convert.ToInt64(DBCommand.ExecuteScalar())
                Mail.ID = MailID

                Return If(MailID > 0, 1, 0)
            Else
                ' Returns 0 when no row carries this sName, since the UPDATE path never inserts.
                Return DBCommand.ExecuteNonQuery()
            End If


        Catch ex As Exception
            ' On any exception the error is logged and -1 is returned. The Finally block still
            ' releases the connection.
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSqliteObjects(DBCommand.Connection, DBCommand, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Import path for mail accounts: an upsert by sName that ignores Mail.ID and skips the "!"
    ''' data-config handling. It always opens and releases its own connection.
    ''' </summary>
    Public Overrides Function schreibeMailForImport(Mail As clsMail) As Integer
        Dim DBCommand As New SqliteCommand

        Try
            DBCommand.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")

            DBCommand.CommandText = String.Format("UPDATE {0} Set Server=@Server,Username=@Username,Passwort=@Passwort,SSL=@SSL,Port=@Port where sName=@sName", "TMAILING")

            DBCommand.Parameters.Clear()
            DBCommand.Parameters.AddWithValue("@sName", Mail.sName)
            DBCommand.Parameters.AddWithValue("@Server", Mail.Server)
            DBCommand.Parameters.AddWithValue("@Username", Mail.Username)
            DBCommand.Parameters.AddWithValue("@Passwort", Mail.Passwort)
            DBCommand.Parameters.AddWithValue("@SSL", Mail.SSL)
            DBCommand.Parameters.AddWithValue("@Port", Mail.Port)


            ' The row count tells whether an account with this name already exists.
            Dim nbRows As Integer = DBCommand.ExecuteNonQuery()

            ' The fallback INSERT reuses the parameters bound above, because both statements use
            ' the same names.
            If nbRows = 0 Then
                DBCommand.CommandText = String.Format("INSERT INTO {0} (sName,Server,Username,Passwort,SSL,Port) VALUES (@sName,@Server,@Username,@Passwort,@SSL,@Port) returning ID", "TMAILING")

                Dim mailID As Long = Convert.ToInt64(DBCommand.ExecuteScalar())
                Mail.ID = mailID

                ' 1 means an insert happened. 0 means the INSERT produced no ID.
                nbRows = If(mailID > 0, 1, 0)
            End If

            ' The result is the UPDATE's row count or the INSERT's 1/0 flag. -1 comes only from
            ' the Catch block.
            Return nbRows

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ' Runs on every path and releases the connection this method opened, together with the
            ' command.
            ReleaseSqliteObjects(DBCommand.Connection, DBCommand, Nothing)
        End Try
    End Function


End Class
