' Routes each data configuration to a write pipeline chosen by its value type, so that pipeline
' can build the configuration's write actions. The constructor fills a lookup from value type to
' one shared pipeline instance per type, and every instance gets the same service manager. The
' collection overload works through the entries in parallel and passes each value to the
' single-item overload; the dictionary keys are not used. A configuration whose type has no entry
' is skipped with a trace warning, and no exception is raised.
Imports System.Threading.Tasks
Imports SiMon_Classes
Imports SiMon_Classes.clsDataKonfig

Public Class DKWritePipelineFactory
    Implements IDKWritePipelineFactory

    Private ReadOnly _ServiceManager As IDKWritePipelineServiceManager
    ''' <summary>
    ''' Filled only in the constructor and only read afterwards, so the parallel loop below does
    ''' nothing but look things up. The XAML type is served by the blob pipeline.
    ''' </summary>
    Private ReadOnly _PipelineImplementations As New Dictionary(Of DataKonfigTyp, IDKWritePipeline)

    Public Sub New(serviceManager As IDKWritePipelineServiceManager)
        MyBase.New()
        _ServiceManager = serviceManager

        _PipelineImplementations.Add(DataKonfigTyp._Integer, New IntegerDKWritePipeline(_ServiceManager))
        _PipelineImplementations.Add(DataKonfigTyp._Bool, New BooleanDKWritePipeline(_ServiceManager))
        _PipelineImplementations.Add(DataKonfigTyp._Numeric, New NumericDKWritePipeline(_ServiceManager))
        _PipelineImplementations.Add(DataKonfigTyp._String, New StringDKWritePipeline(_ServiceManager))
        _PipelineImplementations.Add(DataKonfigTyp._XAML, New BlobDKWritePipeline(_ServiceManager))
        _PipelineImplementations.Add(DataKonfigTyp._DateTime, New DateTimeDKWritePipeline(_ServiceManager))
    End Sub

    Public Sub GenerateWriteActions(input As IEnumerable(Of KeyValuePair(Of String, clsDataKonfig))) Implements IDKWritePipelineFactory.GenerateWriteActions
        ' Items run concurrently, so one shared pipeline instance can be building actions for
        ' several configurations at once. Default ParallelOptions put no limit on the degree of
        ' parallelism.
        Parallel.ForEach(input, New ParallelOptions(), Sub(item As KeyValuePair(Of String, clsDataKonfig), state As ParallelLoopState, index As Long)
                                                          Dim dk As clsDataKonfig = item.Value

                                                          GenerateWriteActions(dk)
                                                      End Sub)
    End Sub

    Public Sub GenerateWriteActions(dk As clsDataKonfig) Implements IDKWritePipelineFactory.GenerateWriteActions
        Dim dkType As DataKonfigTyp = dk.valuetyp
        Dim pipeLineImplementation As IDKWritePipeline = Nothing
        ' Any DataKonfigTyp other than the six registered above ends up here.
        If Not _PipelineImplementations.TryGetValue(dkType, pipeLineImplementation) Then
            Trace.TraceWarning($"Did not find pipeline implementation for dk {dk.sName} with type {dkType}")

            Exit Sub
        End If

        pipeLineImplementation.GenerateWriteActions(dk)
    End Sub
End Class
