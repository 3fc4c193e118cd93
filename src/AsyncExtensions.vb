Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.Threading.Tasks

''' <summary>
'''     Provides various extension methods for async tasks.
''' </summary>
Module AsyncExtensions
    ''' <summary>
    '''     Exposes the Task as IAsyncResult.
    ''' </summary>
    ''' <typeparam name="T">The result type of the task.</typeparam>
    ''' <param name="task">The task to wrap.</param>
    ''' <param name="callback">The callback passed to BeginXxx.</param>
    ''' <param name="state">The state object passed to BeginXxx.</param>
    ''' <returns>An instance of IAsyncResult bound to specified task.</returns>
    ''' <exception cref="ArgumentNullException">
    ''' If no task was specified.
    ''' </exception>
    <Extension()>
    Public Function AsApm(Of T)(task As Task(Of T), callback As AsyncCallback, state As Object) As IAsyncResult
        If task Is Nothing Then
            Throw New ArgumentNullException("Async Task: task parameter")
        End If

        ' Passing state makes it the AsyncState of the returned IAsyncResult, as the
        ' BeginXxx/EndXxx pattern expects.
        Dim tcs = New TaskCompletionSource(Of T)(state)
        task.ContinueWith(Sub(temp)
                              If temp.IsFaulted Then
                                  ' The original exception is dropped; EndXxx callers see only
                                  ' this generic message.
                                  tcs.TrySetException(New Exception("Async call failed"))
                              ElseIf temp.IsCanceled Then
                                  tcs.TrySetCanceled()
                              Else
                                  tcs.TrySetResult(temp.Result)
                              End If

                              ' The callback runs after tcs is completed, so calling EndXxx inside
                              ' it does not block.
                              If callback IsNot Nothing Then
                                  callback(tcs.Task)
                              End If
                          End Sub, TaskScheduler.Default)

        Return tcs.Task
    End Function
End Module
