''' <summary>Easy to use Comparer which orders by <see cref="FileTaskRequest.WhenToProcess"/>, then <see cref="FileTaskRequest.RequestOrder"/>,
''' and finally by <see cref="FileTaskRequest.InstanceId"/>.</summary>
Public Class FileTaskRequestComparer
    Implements System.Collections.Generic.IComparer(Of FileTaskRequest)
    ''' <summary>
    ''' Orders by WhenToProcess only when both dates are real, then by RequestOrder, then by
    ''' InstanceId.
    ''' </summary>
    Public Function Compare(ByVal x As FileTaskRequest, ByVal y As FileTaskRequest) As Integer Implements System.Collections.Generic.IComparer(Of FileTaskRequest).Compare
        Dim rslt As Integer
        ' A date at or before 1/1/1900 counts as unset. If either side is unset, the dates tie and
        ' RequestOrder decides.
        If x.WhenToProcess > #1/1/1900# AndAlso _
                y.WhenToProcess > #1/1/1900# Then
            rslt = x.WhenToProcess.CompareTo(y.WhenToProcess)
        Else
            rslt = 0
        End If
        If rslt = 0 Then
            rslt = x.RequestOrder.CompareTo(y.RequestOrder)
            If rslt = 0 Then
                rslt = x.InstanceId.CompareTo(y.InstanceId)
            End If
        End If
        Return rslt
    End Function
End Class
