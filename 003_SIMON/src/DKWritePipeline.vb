' Builds, for one data configuration (DK), an ordered list of write delegates and supplies the
' delegates themselves. GenerateWriteActions has the Add methods append checks, a websocket push,
' one database write chosen by WriteDecisionTreeString, a cache update and a trigger, then passes
' the list to the subclass through SetPipelineActions. Every delegate gets the DK and the write
' input by reference, and earlier delegates pass decisions to later ones through flags on the
' input: DateIsOld, IsLastValueDifferentFromNewValue and DontTrigger. Because of those flags the
' order in AddWriteActions matters. Database writes go straight through the DB handler for config
' DKs and onto the dataflow stack in the stack cache for all other DKs.
Imports System.Collections.Concurrent
Imports System.Data.Common
Imports System.Runtime.CompilerServices
Imports Simon_MobileAppWebsocketVBHandler
Imports SiMon_Common.DependencyInjection
Imports SiMon_Classes
Imports System.Threading.Tasks.Dataflow

''' <summary>
''' A subclass must supply the five MustOverride members. Most value reading, comparing, storing and
''' triggering in the delegates below goes through them, while the base class holds the ordering and
''' flag logic.
''' </summary>
Public MustInherit Class DKWritePipeline
    Implements IDKWritePipeline

    Protected ReadOnly _ServiceManager As IDKWritePipelineServiceManager
    ''' <summary>
    ''' The services are copied from the service manager once in the constructor. The DB handler is
    ''' only read through .Value inside WriteAction_WriteDkWithoutStack, so it is needed only when a
    ''' config DK is written directly.
    ''' </summary>
    Protected ReadOnly _DbHandler As SimpleLazy(Of IDBHandler)
    Protected ReadOnly _DbStackCache As IDBStackCache
    Protected ReadOnly _WebsocketSender As IHostWebsocketSender
    Protected ReadOnly _DbCache As IDBCache

    ''' <summary>
    ''' Holds the eleven database write delegates. AddWriteValueToDBDelegate asks it for one of them
    ''' from four flags: history, last value, only on change and revision-safe. AddressOf binds to
    ''' the overridable methods, so a subclass override is what ends up in the tree.
    ''' </summary>
    Protected Friend WriteDecisionTreeString As New WriteDecisionTree(AddressOf NoWriteAction,
        AddressOf TryToAddNoHistoryDKToDBStack,
        AddressOf TryToAddNoHistoryOnlyOnChangeToDBStack,
        AddressOf WOLDBStackAdd,
        AddressOf NormalDBStackAddRevisionssicherWOL,
        AddressOf NormalDBStackAddOnlyOnChangeWOL,
        AddressOf DBStackAddRevisionsaveOnlyOnChangeWOL,
        AddressOf NormalDBStackAdd,
        AddressOf DBStackAddLastValueHistoryRevisionssicher,
        AddressOf DBStackAddLastValueAndHistoryOnlyIfValueChange,
        AddressOf DBStackAddLastValueAndHistoryOnlyIfValueChangeAndHistoryRevisionssicher)

    ''' <summary>
    ''' GetInputValue and GetDKValue return Object and are compared with =, &lt;, &gt; and
    ''' subtraction under late binding in the checks below. Their results must therefore support
    ''' those operators; the trigger and cache members are called only at the end of the pipeline.
    ''' </summary>
    Protected Friend MustOverride Function GetInputValue(Input As clsWriteAction_Input) As Object
    Protected Friend MustOverride Function GetDKValue(dk As clsDataKonfig) As Object
    Protected Friend MustOverride Sub TriggerLastValue(dk As clsDataKonfig)

    Protected Friend MustOverride Sub SetLastValueWithoutTrigger(dk As clsDataKonfig, Input As clsWriteAction_Input)

    ''' <summary>
    ''' Receives the finished delegate list. How the list is run, and what a False result from a
    ''' delegate does to the rest of it, is decided by the subclass.
    ''' </summary>
    Protected Friend MustOverride Sub SetPipelineActions(dk As clsDataKonfig, actions As List(Of clsDataKonfig.DelegateCheckNoType))

    Protected Sub New(serviceManager As IDKWritePipelineServiceManager)

        ' References are taken from the service manager once and never replaced, so a later change
        ' in the manager is not seen by this instance.
        _DbStackCache = serviceManager.DbStackCache
        _WebsocketSender = serviceManager.WebsocketSender
        _DbCache = serviceManager.DbCache
        _DbHandler = serviceManager.DbHandler
        _ServiceManager = serviceManager

    End Sub

#Region "Debug und Trace"
    Private Sub Trace_SchreibeDataWert2DB_ByDataKonfig(
    dk As clsDataKonfig, _WertInt As Integer, _WertBool As Integer, _WertNumeric As Double,
    _WertText As String, _WertDate As Date, _Datum As Date, ByRef writeIdentifier As String)
      Dim myTrace As Boolean
      Dim myID As Guid
      Dim myTyp As clsDataKonfig.DataKonfigTyp
    End Sub

    Private Sub Trace_CallDatakonfigAction_BeforeAction(
      dk As clsDataKonfig, actionCall As clsDataKonfig.DelegateCheckNoType,
      actionIndex As Integer, debugIdentifier As String)

      Dim mySName As String
      Dim myTrace2 As Boolean
      Dim myTrace3 As Boolean
    End Sub

    Private Sub Trace_CallDatakonfigAction_AfterAction(
      dk As clsDataKonfig, actionIndex As Integer, debugIdentifier As String, success As Boolean)
      Dim mySName As String
      Dim myTrace2 As Boolean
      Dim myTrace3 As Boolean
    End Sub

    Private Sub Trace_CheckDateForOldDate(myDK As clsDataKonfig, Input As clsWriteAction_Input)
      Dim myTrace2 As Boolean
      Dim myTrace3 As Boolean
    End Sub

    Private Sub Trace_SetInCacheWithoutTriggerOnlyOnChange(myDK As clsDataKonfig, Input As clsWriteAction_Input)
      Dim myTrace2 As Boolean
      Dim myTrace3 As Boolean
    End Sub

    Private Sub Trace_SetInCacheWithoutTrigger_BeforeAction(myDK As clsDataKonfig, Input As clsWriteAction_Input)
      Dim myTrace As Boolean
      Dim myTrace2 As Boolean
      Dim myTrace3 As String
    End Sub

    Private Sub Trace_SetInCacheWithoutTrigger_AfterAction(myDK As clsDataKonfig)
      Dim myTrace As Boolean
    End Sub

    Private Sub Trace_AddToStack(MyItem As DbDkWriteArgs)
      Dim myTrace As Boolean
    End Sub

    Private Sub Trace_CheckIgnoreValues_BeforeAction(myDK As clsDataKonfig, input As clsWriteAction_Input)
      Dim mySName As String
      Dim myTrace2 As Boolean
      Dim myTrace3 As Boolean
    End Sub

    Private Sub Trace_CheckIgnoreValues_AfterAction(myDK As clsDataKonfig, shouldContinue As Boolean)
      Dim myTrace As Boolean
    End Sub

    Private Sub Trace_CheckMinMaxValues_BeforeAction(myDK As clsDataKonfig, input As clsWriteAction_Input)
      Dim myTrace As Boolean
      Dim myTrace2 As Boolean
      Dim myTrace3 As Boolean
    End Sub

    Private Sub Trace_CheckMinMaxValues_AfterAction(myDK As clsDataKonfig, shouldContinue As Boolean)
      Dim myTrace As Boolean
    End Sub

    Private Sub Trace_CheckValueChangeRange_BeforeAction(myDK As clsDataKonfig, input As clsWriteAction_Input)
      Dim myTrace As Boolean
      Dim myTrace2 As Boolean
      Dim myTrace3 As Boolean
    End Sub

    Private Sub Trace_CheckValueChangeRange_AfterAction(myDK As clsDataKonfig, shouldContinue As Boolean)
      Dim myTrace As Boolean
    End Sub

    Private Sub Trace_TriggerIfNeeded(myDK As clsDataKonfig, input As clsWriteAction_Input)
      Dim myTrace2 As Boolean
      Dim myTrace3 As Boolean
    End Sub

    Private Sub Trace_CheckForOnlyOnChange(myDK As clsDataKonfig, input As clsWriteAction_Input)
      Dim myTrace2 As Boolean
      Dim myTrace3 As Boolean
    End Sub

#End Region

    ''' <summary>
    ''' A new list is built on every call from the DK's current settings. Changing flags such as
    ''' onlyOnChange, Revisionssicher or timePeriod therefore only takes effect after this method
    ''' runs again.
    ''' </summary>
    Public Sub GenerateWriteActions(dk As clsDataKonfig) Implements IDKWritePipeline.GenerateWriteActions
      Dim writeList As List(Of clsDataKonfig.DelegateCheckNoType) = New List(Of clsDataKonfig.DelegateCheckNoType)()
      AddWriteActions(dk, writeList)
      SetPipelineActions(dk, writeList)
    End Sub

#Region "Write delegate verwaltung"

    ''' <summary>
    ''' The order is the pipeline order and carries dependencies. The time cut must come before the
    ''' old-date check so both dates are compared after cutting. DateIsOld and
    ''' IsLastValueDifferentFromNewValue must be set before the DB write and cache delegates read
    ''' them. The cache delegate must come before TriggerIfNeeded, which reads the DontTrigger flag
    ''' it sets.
    ''' </summary>
    Protected Friend Overridable Sub AddWriteActions(dk As clsDataKonfig, writeList As List(Of clsDataKonfig.DelegateCheckNoType))
      ' Add check for ignore values
      AddCheckIgnoreValueDelegate(dk, writeList)

      AddTimePeriodDelegates(dk, writeList)
      AddCheckDateForOldDateDelegate(dk, writeList)
      AddCheckForIsNothingDelegate(dk, writeList)
      AddPushToWebsocketDelegate(dk, writeList)
      AddCheckForOnlyOnChangeDelegate(dk, writeList)
      AddWriteValueToDBDelegate(dk, writeList)
      AddSetCacheValueWithoutTriggerDelegate(dk, writeList)
      AddTriggerDelegate(dk, writeList)

    End Sub

    Protected Friend Overridable Sub AddCheckIgnoreValueDelegate(dk As clsDataKonfig, writeList As List(Of clsDataKonfig.DelegateCheckNoType))
      ' A missing list and an empty list both mean that no ignore check is added, so
      ' CheckIgnoreValues never runs against Nothing from this path.
      If dk.m_IgnoreValuesList Is Nothing Then Exit Sub
      If dk.m_IgnoreValuesList.Count = 0 Then Exit Sub
      writeList.Add(AddressOf CheckIgnoreValues)
    End Sub

    Protected Friend Overridable Sub AddCheckMinMaxValuesDelegate(dk As clsDataKonfig, writeList As List(Of clsDataKonfig.DelegateCheckNoType))
      ' Both limits at zero counts as no range. With minValue 0 and maxValue 100 the check is
      ' added; with both 0 it is not. A range of exactly 0 to 0 therefore cannot be enforced this
      ' way.
      If dk.maxValue <> 0 OrElse dk.minValue <> 0 Then
        writeList.Add(AddressOf CheckMinMaxValues)
      End If
    End Sub

    Protected Friend Overridable Sub AddCheckValueChangeRangeDelegate(dk As clsDataKonfig, writeList As List(Of clsDataKonfig.DelegateCheckNoType))
      ' Zero or a negative range means no check. The time window valueChangeTimeRange is tested
      ' only later, inside CheckValueChangeRange.
      If dk.valueChangeRange <= 0 Then Exit Sub
      writeList.Add(AddressOf CheckValueChangeRange)
    End Sub

    Protected Friend Overridable Sub AddTimePeriodDelegates(dk As clsDataKonfig, writeList As List(Of clsDataKonfig.DelegateCheckNoType))
      ' Both cut delegates are added together, so the input date and the DK's own date are cut the
      ' same way before CheckDateForOldDate compares them.
      If dk.timePeriod = DataKonfigTimeperiod.NoTimePeriod Then Exit Sub
      writeList.Add(AddressOf CutWriteDate)
      writeList.Add(AddressOf CutDatakonfigDate)
    End Sub

    Protected Friend Overridable Sub AddCheckDateForOldDateDelegate(dk As clsDataKonfig, writeList As List(Of clsDataKonfig.DelegateCheckNoType))
      writeList.Add(AddressOf CheckDateForOldDate)
    End Sub

    Protected Friend Overridable Sub AddCheckForIsNothingDelegate(dk As clsDataKonfig, writeList As List(Of clsDataKonfig.DelegateCheckNoType))
      writeList.Add(AddressOf CheckForIsNothing)
    End Sub

    Protected Friend Overridable Sub AddPushToWebsocketDelegate(dk As clsDataKonfig, writeList As List(Of clsDataKonfig.DelegateCheckNoType))
      writeList.Add(AddressOf PushToWebsocket)
    End Sub

    Protected Friend Overridable Sub AddCheckForOnlyOnChangeDelegate(dk As clsDataKonfig, writeList As List(Of clsDataKonfig.DelegateCheckNoType))
      writeList.Add(AddressOf CheckForOnlyOnChange)
    End Sub

    Protected Friend Overridable Sub AddWriteValueToDBDelegate(dk As clsDataKonfig, writeList As List(Of clsDataKonfig.DelegateCheckNoType))
      ' DKs whose ID is 0 or negative get no database write delegate at all, but they still get
      ' the checks, websocket push, cache update and trigger.
      If Not dk.ID > 0 Then Return
      Dim isWriteHistory As Boolean = dk.IsWriteHistory()
      ' A global NoHistory setting in the DB cache overrides the DK's own history flag. With
      ' NoHistory set, the tree is always asked for a delegate that does not write history.
      If _DbCache.NoHistory Then
        isWriteHistory = False
      End If
      ' Only the value 1 counts as set for onlyOnChange and Revisionssicher here.
      ' AddSetCacheValueWithoutTriggerDelegate instead treats any nonzero onlyOnChange as set.
      Dim mydelegate As clsDataKonfig.DelegateCheckNoType = WriteDecisionTreeString.GetCorrectDelegate(isWriteHistory, dk.IsWriteLastValue(), dk.onlyOnChange = 1, dk.Revisionssicher = 1)
      writeList.Add(mydelegate)
    End Sub

    Protected Friend Overridable Sub AddSetCacheValueWithoutTriggerDelegate(dk As clsDataKonfig, writeList As List(Of clsDataKonfig.DelegateCheckNoType))
      ' With onlyOnChange nonzero, an unchanged value leaves the cache alone and sets DontTrigger.
      ' Otherwise every value that is not old-dated is written to the cache.
      If dk.onlyOnChange <> 0 Then
        writeList.Add(AddressOf SetInCacheWithoutTriggerOnlyOnChange)
      Else
        writeList.Add(AddressOf SetInCacheWithoutTrigger)
      End If
    End Sub

    Protected Friend Overridable Sub AddTriggerDelegate(dk As clsDataKonfig, writeList As List(Of clsDataKonfig.DelegateCheckNoType))
      writeList.Add(AddressOf TriggerIfNeeded)
    End Sub

#End Region

#Region "Write delegate implementation"

    ''' <summary>
    ''' Used by the decision tree for flag combinations that need no database write. Returning True
    ''' keeps the pipeline result unchanged.
    ''' </summary>
    Protected Friend Overridable Function NoWriteAction(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
      Return True
    End Function


    ''' <summary>
    ''' Writes a DK synchronously, bypassing the stack. It opens a config connection and a history
    ''' connection from the DB handler and always uses the doLastValue write type. The value is
    ''' chosen by the DK's value type: Bool and Integer both use InputValueIntBool, String and XAML
    ''' use GetInputValue, Numeric and DateTime use their own input fields. Only a DbDkWrite result
    ''' of 1 gives True. An unknown type, any other result or an exception gives False, and
    ''' exceptions are logged rather than rethrown.
    ''' </summary>
    Protected Friend Overridable Function WriteAction_WriteDkWithoutStack(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
      Dim ret As Boolean
      Dim myReturn As Integer = 1
      With _DbHandler.Value
        Dim conns As IDBHandlerConnections = .Connections
        Dim dkHandler As IDBHandlerDataKonfigs = .DataKonfigs
        Dim con1 As IDbConnection = conns.GetNewConnection(DBConnectionType.Config, True, "")
        Dim con2 As IDbConnection = conns.GetNewConnection(DBConnectionType.History, True, "")

        Try
          Dim args As New DbDkWriteArgs(myDK) With {
          .Datum = Input.InputDate,
          .myType = DbDkWriteType.doLastValue
          }

          Select Case myDK.valuetyp
            Case clsDataKonfig.DataKonfigTyp._Bool
              args.Wert = Input.InputValueIntBool
            Case clsDataKonfig.DataKonfigTyp._Integer
              args.Wert = Input.InputValueIntBool
            Case clsDataKonfig.DataKonfigTyp._Numeric
              args.Wert = Input.InputValueNumeric
            Case clsDataKonfig.DataKonfigTyp._String
              args.Wert = GetInputValue(Input)
            Case clsDataKonfig.DataKonfigTyp._XAML
              args.Wert = GetInputValue(Input)
            Case clsDataKonfig.DataKonfigTyp._DateTime
              args.Wert = Input.InputValueDateTime
            ' Unknown value types leave without writing; the connections are handed back to the
            ' handler before returning.
            Case Else
              conns.ReleaseDBObject(con1)
              conns.ReleaseDBObject(con2)
              Return False
          End Select

          myReturn = dkHandler.DbDkWrite(args, con1, con2, False)

        Catch ex As Exception
          LogError(ex, True, False)
          Return False
        Finally
          ' Runs on every exit path, including the early return and an exception, so both
          ' connections are returned to the handler.
          If Not con1 Is Nothing Then conns.ReleaseDBObject(con1)
          If Not con2 Is Nothing Then conns.ReleaseDBObject(con2)
        End Try
      End With

      If myReturn = 1 Then
        ret = True
      Else
        ret = False
      End If
      Return ret

    End Function

    ''' <summary>
    ''' Returns False only if CutDate throws; the exception is logged, not passed on.
    ''' </summary>
    Protected Friend Overridable Function CutWriteDate(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
      Try
        DataKonfigTimeperiodHelpers.CutDate(myDK.timePeriod, Input.InputDate)
      Catch myEx As Exception
        LogError(myEx, True, False)
        Return False
      End Try
      Return True
    End Function

    ''' <summary>
    ''' Cuts the DK's stored date with its own method so it matches the cut input date when
    ''' CheckDateForOldDate compares them.
    ''' </summary>
    Protected Friend Overridable Function CutDatakonfigDate(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
      Try
        myDK.CutDate()
      Catch ex As Exception
        LogError(ex, True, False)
        Return False
      End Try
      Return True
    End Function

    ''' <summary>
    ''' Marks the input as old when the DK already holds a strictly newer date. For example, a
    ''' stored date of 10:05 and an input of 10:00 sets DateIsOld, but two equal dates do not. The
    ''' flag is only ever set here, never cleared.
    ''' </summary>
    Protected Friend Overridable Function CheckDateForOldDate(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
      'Prüfe ob Datumsstempel älter als der neue Datumsstempel
      Try
        If myDK.Datum > Input.InputDate Then
          Input.DateIsOld = True
        End If
        Trace_CheckDateForOldDate(myDK, Input)
      Catch ex As Exception
        LogError(ex, True, False)
        Return False
      End Try
      Return True
    End Function

    ''' <summary>
    ''' The DK is always recorded as changed. The value is written with doLastValue only when it
    ''' differs and is not older than the stored date, so an unchanged value or an old one is not
    ''' written.
    ''' </summary>
    Protected Friend Overridable Function TryToAddNoHistoryOnlyOnChangeToDBStack(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
      Try
        AddToDKChangedList(myDK.sName)
        If Input.IsLastValueDifferentFromNewValue AndAlso Not Input.DateIsOld Then
          Dim args As New DbDkWriteArgs(myDK) With {
          .Datum = Input.InputDate,
          .Wert = GetInputValue(Input),
          .myType = DbDkWriteType.doLastValue
          }
          StackOrDirectWrite(myDK, Input, args)
        End If
      Catch ex As Exception
        LogError(ex, True, False)
        Return False
      End Try
      Return True
    End Function

    ''' <summary>
    ''' Writes with pwritewerteWOL when the value changed or the date is old. An unchanged value
    ''' with an older date is therefore still written, while an unchanged current value is not.
    ''' </summary>
    Protected Friend Overridable Function NormalDBStackAddOnlyOnChangeWOL(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
      Try
        AddToDKChangedList(myDK.sName)
        If Input.IsLastValueDifferentFromNewValue OrElse Input.DateIsOld Then
          Dim args As New DbDkWriteArgs(myDK) With {
          .Datum = Input.InputDate,
          .Wert = GetInputValue(Input),
          .myType = DbDkWriteType.pwritewerteWOL
          }
          StackOrDirectWrite(myDK, Input, args)
        End If
      Catch ex As Exception
        LogError(ex, True, False)
        Return False
      End Try
      Return True
    End Function

    ''' <summary>
    ''' Same condition as NormalDBStackAddOnlyOnChangeWOL but with the revisionsaveWOL write type.
    ''' </summary>
    Protected Friend Overridable Function DBStackAddRevisionsaveOnlyOnChangeWOL(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
      Try
        AddToDKChangedList(myDK.sName)
        If Input.IsLastValueDifferentFromNewValue OrElse Input.DateIsOld Then
          Dim args As New DbDkWriteArgs(myDK) With {
          .Datum = Input.InputDate,
          .Wert = GetInputValue(Input),
          .myType = DbDkWriteType.revisionsaveWOL
          }
          StackOrDirectWrite(myDK, Input, args)
        End If
      Catch ex As Exception
        LogError(ex, True, False)
        Return False
      End Try
      Return True
    End Function

    ''' <summary>
    ''' Always writes, whether or not the value changed. Old-dated input uses revisionsaveWOL and
    ''' current input uses revisionsave.
    ''' </summary>
    Protected Friend Overridable Function DBStackAddLastValueHistoryRevisionssicher(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
      Try
        AddToDKChangedList(myDK.sName)
        If Input.DateIsOld Then
          'Update only last value on db
          Dim args As New DbDkWriteArgs(myDK) With {
          .Datum = Input.InputDate,
          .Wert = GetInputValue(Input),
          .myType = DbDkWriteType.revisionsaveWOL
          }
          StackOrDirectWrite(myDK, Input, args)
        Else
          'Schreibe Last value und history in DB
          Dim args As New DbDkWriteArgs(myDK) With {
          .Datum = Input.InputDate,
          .Wert = GetInputValue(Input),
          .myType = DbDkWriteType.revisionsave
          }
          StackOrDirectWrite(myDK, Input, args)

        End If

      Catch ex As Exception
        LogError(ex, True, False)
        Return False
      End Try
      Return True
    End Function

    ''' <summary>
    ''' Old-dated input is always written with pwritewerteWOL. Current input is written with
    ''' pwritewerte only if the value changed, so a repeated current value produces no write.
    ''' </summary>
    Protected Friend Overridable Function DBStackAddLastValueAndHistoryOnlyIfValueChange(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
      Try
        AddToDKChangedList(myDK.sName)
        If Input.DateIsOld Then
          'Update only last value on db
          Dim args As New DbDkWriteArgs(myDK) With {
          .Datum = Input.InputDate,
          .Wert = GetInputValue(Input),
          .myType = DbDkWriteType.pwritewerteWOL
          }
          StackOrDirectWrite(myDK, Input, args)
        Else
          If Input.IsLastValueDifferentFromNewValue Then
            'Schreibe Last value und history
            Dim args As New DbDkWriteArgs(myDK) With {
            .Datum = Input.InputDate,
            .Wert = GetInputValue(Input),
            .myType = DbDkWriteType.pwritewerte
            }
            StackOrDirectWrite(myDK, Input, args)
          End If
        End If

      Catch ex As Exception
        LogError(ex, True, False)
        Return False
      End Try
      Return True
    End Function

    ''' <summary>
    ''' Same branching as DBStackAddLastValueAndHistoryOnlyIfValueChange, but with revisionsaveWOL
    ''' for old dates and revisionsave for changed current values.
    ''' </summary>
    Protected Friend Overridable Function DBStackAddLastValueAndHistoryOnlyIfValueChangeAndHistoryRevisionssicher(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
      Try
        AddToDKChangedList(myDK.sName)
        If Input.DateIsOld Then
          'Update only last value on db
          Dim args As New DbDkWriteArgs(myDK) With {
          .Datum = Input.InputDate,
          .Wert = GetInputValue(Input),
          .myType = DbDkWriteType.revisionsaveWOL
          }
          StackOrDirectWrite(myDK, Input, args)
        Else
          If Input.IsLastValueDifferentFromNewValue Then
            'Schreibe Last value und history
            Dim args As New DbDkWriteArgs(myDK) With {
            .Datum = Input.InputDate,
            .Wert = GetInputValue(Input),
            .myType = DbDkWriteType.revisionsave
            }
            StackOrDirectWrite(myDK, Input, args)
          End If
        End If

      Catch ex As Exception
        LogError(ex, True, False)
        Return False
      End Try
      Return True
    End Function

    ''' <summary>
    ''' Always writes regardless of change or date. The write type comes from the DK's
    ''' Revisionssicher value, where 0 gives pwritewerteWOL and anything else gives revisionsaveWOL.
    ''' </summary>
    Protected Friend Overridable Function WriteAction_String_OnlyOnChangeDBStackAddWOL(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
      Try
        AddToDKChangedList(myDK.sName)
        If myDK.Revisionssicher = 0 Then
          Dim args As New DbDkWriteArgs(myDK) With {
          .Datum = Input.InputDate,
          .Wert = GetInputValue(Input),
          .myType = DbDkWriteType.pwritewerteWOL
          }
          StackOrDirectWrite(myDK, Input, args)
        Else
          Dim args As New DbDkWriteArgs(myDK) With {
        .Datum = Input.InputDate,
        .Wert = GetInputValue(Input),
        .myType = DbDkWriteType.revisionsaveWOL
        }
          StackOrDirectWrite(myDK, Input, args)
        End If
      Catch ex As Exception
        LogError(ex, True, False)
        Return False
      End Try
      Return True
    End Function

    ''' <summary>
    ''' Unconditional revisionsaveWOL write; the change and date flags are not read.
    ''' </summary>
    Protected Friend Overridable Function NormalDBStackAddRevisionssicherWOL(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
      Try
        AddToDKChangedList(myDK.sName)
        Dim args As New DbDkWriteArgs(myDK) With {
        .Datum = Input.InputDate,
        .Wert = GetInputValue(Input),
        .myType = DbDkWriteType.revisionsaveWOL
        }
        StackOrDirectWrite(myDK, Input, args)
      Catch ex As Exception
        LogError(ex, True, False)
        Return False
      End Try
      Return True
    End Function

    ''' <summary>
    ''' Unconditional pwritewerteWOL write; the change and date flags are not read.
    ''' </summary>
    Protected Friend Overridable Function WOLDBStackAdd(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
      Try
        AddToDKChangedList(myDK.sName)
        Dim args As New DbDkWriteArgs(myDK) With {
        .Datum = Input.InputDate,
        .Wert = GetInputValue(Input),
        .myType = DbDkWriteType.pwritewerteWOL
        }
        StackOrDirectWrite(myDK, Input, args)
      Catch ex As Exception
        LogError(ex, True, False)
        Return False
      End Try
      Return True
    End Function

    ''' <summary>
    ''' Unlike the other write delegates, this one does not record the DK in the changed list. A
    ''' null DK throws into the local Catch, so it is logged and reported as False. Old-dated input
    ''' returns True without writing.
    ''' </summary>
    Protected Friend Overridable Function TryToAddNoHistoryDKToDBStack(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
      Try
        If myDK Is Nothing Then
          Throw New InvalidOperationException("myDK is nothing")
        End If
        If Input.DateIsOld Then
          Return True
        End If
        Dim args As New DbDkWriteArgs(myDK) With {
        .Datum = Input.InputDate,
        .Wert = GetInputValue(Input),
        .myType = DbDkWriteType.doLastValue
        }
        StackOrDirectWrite(myDK, Input, args)
      Catch ex As Exception
        LogError(ex, True, False)
        Return False
      End Try
      Return True
    End Function

    ''' <summary>
    ''' Covers four cases. A changed value with Revisionssicher 0 uses pwritewerte, or
    ''' pwritewerteWOL if old. A changed value on a revision-safe DK uses revisionsave, or
    ''' revisionsaveWOL if old. An unchanged value newer than lastvalueupdate uses the WOL type
    ''' matching Revisionssicher. An unchanged value not newer uses doLastValue. Only the changed
    ''' branch records the DK as changed.
    ''' </summary>
    Protected Friend Overridable Function WriteAction_String_OnlyOnChangeDBStackAdd(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
      Try
        If Input.IsLastValueDifferentFromNewValue Then
          AddToDKChangedList(myDK.sName)
          If myDK.Revisionssicher = 0 Then
            If Not Input.DateIsOld Then
              Dim args As New DbDkWriteArgs(myDK) With {
              .Datum = Input.InputDate,
              .Wert = GetInputValue(Input),
              .myType = DbDkWriteType.pwritewerte
              }
              StackOrDirectWrite(myDK, Input, args)
            Else
              Dim args As New DbDkWriteArgs(myDK) With {
              .Datum = Input.InputDate,
              .Wert = GetInputValue(Input),
              .myType = DbDkWriteType.pwritewerteWOL
              }
              StackOrDirectWrite(myDK, Input, args)
            End If
          Else
            Dim args As New DbDkWriteArgs(myDK) With {
            .Datum = Input.InputDate,
            .Wert = GetInputValue(Input),
            .myType = If(Input.DateIsOld, DbDkWriteType.revisionsaveWOL, DbDkWriteType.revisionsave)
            }
            StackOrDirectWrite(myDK, Input, args)
          End If
        Else
          ' Compares against the cached last update, not against DateIsOld, so an unchanged value
          ' whose date equals lastvalueupdate falls through to doLastValue.
          If myDK.lastvalueupdate(True, 1) < Input.InputDate Then
            If myDK.Revisionssicher = 0 Then
              Dim args As New DbDkWriteArgs(myDK) With {
              .Datum = Input.InputDate,
              .Wert = GetInputValue(Input),
              .myType = DbDkWriteType.pwritewerteWOL
              }
              StackOrDirectWrite(myDK, Input, args)
            Else
              Dim args As New DbDkWriteArgs(myDK) With {
              .Datum = Input.InputDate,
              .Wert = GetInputValue(Input),
              .myType = DbDkWriteType.revisionsaveWOL
              }
              StackOrDirectWrite(myDK, Input, args)
            End If
          Else
            Dim args As New DbDkWriteArgs(myDK) With {
          .Datum = Input.InputDate,
          .Wert = GetInputValue(Input),
          .myType = DbDkWriteType.doLastValue
          }
            StackOrDirectWrite(myDK, Input, args)
          End If
        End If
      Catch ex As Exception
        LogError(ex, True, False)
        Return False
      End Try
      Return True
    End Function

    ''' <summary>
    ''' Always writes and records the DK as changed. Current input uses pwritewerte and old-dated
    ''' input uses pwritewerteWOL, whatever the change flag says.
    ''' </summary>
    Protected Friend Overridable Function NormalDBStackAdd(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
      Try
        AddToDKChangedList(myDK.sName)
        If Not Input.DateIsOld Then
          Dim args As New DbDkWriteArgs(myDK) With {
          .Datum = Input.InputDate,
          .Wert = GetInputValue(Input),
          .myType = DbDkWriteType.pwritewerte
          }
          StackOrDirectWrite(myDK, Input, args)
        Else
          Dim args As New DbDkWriteArgs(myDK) With {
          .Datum = Input.InputDate,
          .Wert = GetInputValue(Input),
          .myType = DbDkWriteType.pwritewerteWOL
          }
          StackOrDirectWrite(myDK, Input, args)
        End If

      Catch ex As Exception
        LogError(ex, True, False)
        Return False
      End Try
      Return True
    End Function

    ''' <summary>
    ''' Unconditional revisionsave write; the date and change flags are not read.
    ''' </summary>
    Protected Friend Overridable Function WriteAction_String_NormalDBStackAddRevisionssicher(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
      Try

        AddToDKChangedList(myDK.sName)
        Dim args As New DbDkWriteArgs(myDK) With {
        .Datum = Input.InputDate,
        .Wert = GetInputValue(Input),
        .myType = DbDkWriteType.revisionsave
        }
        StackOrDirectWrite(myDK, Input, args)
      Catch ex As Exception
        LogError(ex, True, False)
        Return False
      End Try
      Return True
    End Function

    ''' <summary>
    ''' Config DKs are written at once through WriteAction_WriteDkWithoutStack, which builds its own
    ''' doLastValue arguments. For them MyItem and its write type are not used, and the result of
    ''' the direct write is not returned to the caller.
    ''' </summary>
    Private Sub StackOrDirectWrite(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input, MyItem As DbDkWriteArgs)

      If myDK.IsConfig Then
        WriteAction_WriteDkWithoutStack(myDK, Input)
      Else
        AddToDBStack(MyItem)
      End If

    End Sub

    ''' <summary>
    ''' Post hands the item to the dataflow target in the stack cache without waiting for it to be
    ''' processed. True here only means that no exception was raised; Post's own result is not
    ''' examined.
    ''' </summary>
    Protected Friend Overridable Function AddToDBStack(MyItem As DbDkWriteArgs) As Boolean
      'Schreibe Datakonfig und Wert in Stack
      Try
        Trace_AddToStack(MyItem)
        DataflowBlock.Post(Of DbDkWriteArgs)(_DbStackCache.DBStack, MyItem)
      Catch ex As Exception
        LogError(ex, True, False)
        Return False
      End Try
      Return True
    End Function


    ''' <summary>
    ''' Returns False at the first ignore entry equal to the input value and True if none matches.
    ''' The comparison is Object against String under late binding, so it follows VB's conversion
    ''' rules rather than exact text equality.
    ''' </summary>
    Protected Friend Overridable Function CheckIgnoreValues(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
      Dim ret As Boolean = True
      Try
        Trace_CheckIgnoreValues_BeforeAction(myDK, Input)
        Dim wertValue As Object = GetInputValue(Input)
        For Each m_ignoreItem As String In myDK.m_IgnoreValuesList
          If wertValue = m_ignoreItem Then
            ret = False
            Exit For
          End If
        Next
        Trace_CheckIgnoreValues_AfterAction(myDK, ret)
      Catch ex As Exception
        LogError(ex, True, False)
        Return False
      End Try
      Return ret
    End Function

    ''' <summary>
    ''' Returns False when the value lies outside minValue to maxValue; the bounds themselves pass.
    ''' For example, with min 0 and max 100, a value of 120 fails and 100 passes.
    ''' </summary>
    Protected Friend Overridable Function CheckMinMaxValues(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
      Dim ret As Boolean = True
      Try
        Trace_CheckMinMaxValues_BeforeAction(myDK, Input)
        Dim wertValue As Object = GetInputValue(Input)
        If wertValue > myDK.maxValue OrElse wertValue < myDK.minValue Then
          ret = False
        End If
        Trace_CheckMinMaxValues_AfterAction(myDK, ret)
      Catch ex As Exception
        LogError(ex, True, False)
        Return False
      End Try
      Return ret
    End Function

    ''' <summary>
    ''' Sends the value and date as strings, along with the UDP flag and the websockets to skip. It
    ''' is placed before CheckForOnlyOnChange and the DB write, so unchanged and old-dated values
    ''' that passed the earlier checks are still pushed.
    ''' </summary>
    Protected Friend Overridable Function PushToWebsocket(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
      Try
        _WebsocketSender.SendDKToWebsocket(myDK.sName, GetInputValue(Input).ToString(), Input.InputDate.ToString(), myDK, Input.IsFromUDP, Input.WebsocketsToIgnore)
      Catch ex As Exception
        LogError(ex, True, False)
        Return False
      End Try
      Return True
    End Function

    ''' <summary>
    ''' Rejects small changes only inside the time window after the last cached update. For example,
    ''' with a window of 10 seconds and a range of 0.5, an input 5 seconds after the last update
    ''' with stored value 20.0 and new value 20.3 gives a delta of 0.3, which returns False. The
    ''' same input 15 seconds after the update passes. With no time window set, the check always
    ''' returns True.
    ''' </summary>
    Protected Friend Overridable Function CheckValueChangeRange(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
      Dim ret As Boolean = True
      Try
        Trace_CheckValueChangeRange_BeforeAction(myDK, Input)
        If myDK.valueChangeTimeRange > 0 Then
          If Input.InputDate <= myDK.lastvalueupdate(True, 1).AddSeconds(myDK.valueChangeTimeRange) Then
            Dim myDelta As Double = -1
            myDelta = Math.Abs(GetDKValue(myDK) - GetInputValue(Input))
            If myDelta <> -1 Then
              If myDelta < myDK.valueChangeRange Then
                ret = False
              End If
            End If
          End If
        End If
        Trace_CheckValueChangeRange_AfterAction(myDK, ret)
      Catch ex As Exception
        LogError(ex, True, False)
        Return False
      End Try
      Return ret
    End Function

    ''' <summary>
    ''' Returns False when the subclass reports no input value, as judged by the
    ''' PortingFromFramework helper. That way no nothing value reaches the websocket push, DB write
    ''' or cache through this check.
    ''' </summary>
    Protected Friend Overridable Function CheckForIsNothing(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
      Try
        If PortingFromFramework.IsNothing(GetInputValue(Input)) Then
          Return False
        End If
      Catch ex As Exception
        LogError(ex, True, False)
        Return False
      End Try
      Return True
    End Function

    ''' <summary>
    ''' Guards the cache update in the only-on-change pipeline. A changed value goes through the
    ''' normal cache update, while an unchanged value skips it and sets DontTrigger so that
    ''' TriggerIfNeeded will not fire.
    ''' </summary>
    Protected Friend Overridable Function SetInCacheWithoutTriggerOnlyOnChange(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
      Try
        Trace_SetInCacheWithoutTriggerOnlyOnChange(myDK, Input)
        If myDK Is Nothing Then
          Throw New Exception("myDK is nothing")
        End If
        If Input.IsLastValueDifferentFromNewValue Then
          SetInCacheWithoutTrigger(myDK, Input)
        Else
          Input.DontTrigger = True

        End If
      Catch ex As Exception
        LogError(ex, True, False)
        Return False
      End Try
      Return True
    End Function

    ''' <summary>
    ''' Runs after the DB write delegate, so that delegate still sees the previous cached value and
    ''' lastvalueupdate. Only input that is not old-dated overwrites the cache; old-dated input
    ''' leaves it alone and suppresses the trigger.
    ''' </summary>
    Protected Friend Overridable Function SetInCacheWithoutTrigger(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
      Try
        Trace_SetInCacheWithoutTrigger_BeforeAction(myDK, Input)
        If myDK Is Nothing Then
          Throw New Exception("myDK is nothing")
        End If
        'Setze LastValue nur wenn der LastValueDate kleiner ist als der neue Wert
        If Not Input.DateIsOld Then
          'Schreibe Wert in den Cache, damit der nächste Wert ihn vergleichen kann
          'Setze myDK.lastvalue = wert
          SetLastValueWithoutTrigger(myDK, Input)
          'Setze myDK.lastvalueupdate = datum
          myDK.lastvalueupdate(False, 1) = Input.InputDate
        Else
          'Ignore Triggers because this value is older than the newest saved one
          Input.DontTrigger = True
        End If
        Trace_SetInCacheWithoutTrigger_AfterAction(myDK)
      Catch ex As Exception
        LogError(ex, True, False)
        Return False
      End Try
      Return True
    End Function

    ''' <summary>
    ''' Uebertragung is set to 1 for every input that reaches this delegate, even when DontTrigger
    ''' stops the trigger itself.
    ''' </summary>
    Protected Friend Overridable Function TriggerIfNeeded(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
      Try
        Trace_TriggerIfNeeded(myDK, Input)
        'Setze Trigger nur wenn der LastValueDate kleiner ist als der neue Wert
        'alles andere sollte ignoriert werden
        'Set value for transfer
        myDK.Uebertragung = 1
        If Not Input.DontTrigger Then
          'Schreibt LastValue in LastValueCache und setzt lastvalueUpdate und informiert die Dependencies
          TriggerLastValue(myDK)
        End If
      Catch ex As Exception
        LogError(ex, True, False)
        Return False
      End Try
      Return True
    End Function

    ''' <summary>
    ''' Compares the cached DK value with the input value under late binding. The flag is only ever
    ''' cleared here, never set, so a changed value keeps whatever value the input arrived with. The
    ''' delegate is always added, even when onlyOnChange is off.
    ''' </summary>
    Protected Friend Overridable Function CheckForOnlyOnChange(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
      Try
        Trace_CheckForOnlyOnChange(myDK, Input)
        If GetDKValue(myDK) = GetInputValue(Input) Then
          Input.IsLastValueDifferentFromNewValue = False
        End If
      Catch ex As Exception
        LogError(ex, True, False)
        Return False
      End Try
      Return True
    End Function

    ''' <summary>
    ''' Records each DK name once, using the name as both key and value. If another thread adds the
    ''' same name between ContainsKey and TryAdd, TryAdd simply returns False, so duplicates never
    ''' cause an error. Failures are logged and swallowed, so a write delegate continues even if
    ''' this step fails.
    ''' </summary>
    Private Sub AddToDKChangedList(mySName As String)
      Try

        With _DbCache.DKChangedList
          If Not .ContainsKey(mySName) Then
            .TryAdd(mySName, mySName)
          End If
        End With
      Catch ex As Exception
        LogError(ex, True, False)
        Exit Sub
      End Try
    End Sub
#End Region

  End Class
