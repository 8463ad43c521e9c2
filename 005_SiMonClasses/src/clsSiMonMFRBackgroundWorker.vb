Imports System.ComponentModel

''' <summary>
''' Background worker that runs one macro, formula or rule (MFR) at a time; the host keeps a pool
''' of them and reuses free ones (not busy and not reserved by MaybeBusy).
''' </summary>
Public Class clsSiMonMFRBackgroundWorker
    Inherits BackgroundWorker

    Public Enum enumMFRType
        Macro
        Formel
        Regel
    End Enum

    Public Delegate Sub DelBWDoWork(sender As Object, e As DoWorkEventArgs)
    Public Delegate Sub DelBWCompleted(sender As Object, e As RunWorkerCompletedEventArgs)

    ''' <summary>sName of the item the worker runs.</summary>
    Public Property RefSName As String
    Public Property MFRType As enumMFRType
    Public Property WorkingItem As Object
    ''' <summary>Reserved for a run that has not started yet.</summary>
    Public Property MaybeBusy As Boolean

    Public ReadOnly Property BWIsBusy As Boolean
        Get
            Return IsBusy
        End Get
    End Property

    Public Sub New(refSName As String, mfrType As enumMFRType, workingItem As Object, doWork As DelBWDoWork, completed As DelBWCompleted)
        Me.RefSName = refSName
        Me.MFRType = mfrType
        Me.WorkingItem = workingItem
        WorkerSupportsCancellation = True
        If doWork IsNot Nothing Then AddHandler Me.DoWork, New DoWorkEventHandler(AddressOf doWork.Invoke)
        If completed IsNot Nothing Then AddHandler Me.RunWorkerCompleted, New RunWorkerCompletedEventHandler(AddressOf completed.Invoke)
    End Sub
End Class
