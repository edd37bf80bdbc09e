Imports System.Threading

' Helpers of the stack's tests, which drive it through NetworkMgt as the program does.
Friend Module StackHelpers

    Function NewNetwork(ByVal key As Integer) As Network
        Dim response As NetworkMgt.NetworkMgtResponseEnum
        NetworkMgt.CreateNetwork(key, Nothing, response)
        Assert.Equal(NetworkMgt.NetworkMgtResponseEnum.NetworkCreated, response)
        Return NetworkMgt.NetworkInfo(key)
    End Function

    ' Frames are processed on the caller's thread unless another test started the receive thread.
    Sub WaitUntil(ByVal condition As Func(Of Boolean), Optional ByVal ms As Integer = 2000)
        Dim sw = Diagnostics.Stopwatch.StartNew()
        While Not condition() AndAlso sw.ElapsedMilliseconds < ms
            Thread.Sleep(5)
        End While
        Assert.True(condition())
    End Sub
End Module
