Imports System.Threading

Friend Module Helpers
    ''' <summary>
    ''' The server's accept thread never ends, and a link's listen thread ends only once its peer
    ''' closes. Mono crashes now and then when the runner aborts threads as it unloads the tests'
    ''' application domain, so the tests run without one (-noappdomain) and these threads are made
    ''' background threads, so that the run still ends by itself.
    ''' </summary>
    Friend Function Background(Of T)(owner As T, field As String) As T
        ThreadOf(owner, field).IsBackground = True
        Return owner
    End Function

    Friend Function ThreadOf(Of T)(owner As T, field As String) As Thread
        Return CType(GetType(T).GetField(field, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(owner), Thread)
    End Function

    Friend Sub WaitFor(condition As Func(Of Boolean))
        Dim deadline As Date = Now.AddSeconds(10)
        Do Until condition() OrElse Now > deadline
            Thread.Sleep(20)
        Loop
        Assert.True(condition())
    End Sub
End Module
