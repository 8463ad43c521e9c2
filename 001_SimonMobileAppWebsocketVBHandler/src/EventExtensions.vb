' Calls each handler of an event delegate with the sender and arguments, running a handler on its
' owner's thread when its target is an ISynchronizeInvoke that reports InvokeRequired.
Imports System.Runtime.CompilerServices
Imports System.ComponentModel

Module EventExtensions
    <Extension()>
    Function Raise(ByVal multicastDelegate As [MulticastDelegate],
               ByVal sender As Object, ByVal e As EventArgs) As Object


        Dim result As Object = Nothing
        Dim threadSafeMulticastDelegate = multicastDelegate
        If threadSafeMulticastDelegate IsNot Nothing Then

            For Each d As [Delegate] In threadSafeMulticastDelegate.GetInvocationList()
                Dim synch As ISynchronizeInvoke = TryCast(d.Target, ISynchronizeInvoke)
                If synch IsNot Nothing AndAlso synch.InvokeRequired Then
                    ' EndInvoke waits until the marshaled handler has finished, so handlers still
                    ' run one after another.
                    result = synch.EndInvoke(synch.BeginInvoke(d, New Object() {sender, e}))
                Else
                    result = d.DynamicInvoke(New Object() {sender, e})
                End If
            Next
        End If

        ' Only the last handler's return value is kept; a null delegate returns Nothing.
        Return result
    End Function
End Module
