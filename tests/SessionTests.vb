''' <summary>
''' Starts sessions through the program and checks four things: start reports a word-character id
''' and success, connect joins that session, end stops it so a later connect fails, and connect
''' without an id is refused with exit code 1.
''' </summary>
Public Class SessionTests
    Implements IDisposable

    Private ReadOnly work As New Workspace()

    <Fact>
    Public Sub StartWritesTheIdOfARunningSession()
        Dim id As String = work.StartSession()

        ' The id must consist of word characters alone, with no surrounding spaces or line breaks.
        Assert.Matches("^\w+$", id)
        Assert.Equal("Success", work.Status())
    End Sub

    <Fact>
    Public Sub ConnectJoinsTheStartedSession()
        Dim id As String = work.StartSession()

        Assert.Equal(0, work.Run("connect", id).Code)
        Assert.Equal("Success", work.Status())
    End Sub

    <Fact>
    Public Sub EndStopsTheSession()
        Dim id As String = work.StartSession()

        Assert.Equal(0, work.Run("end", id).Code)
        Assert.Equal("Success", work.Status())
        ' Ending must make the id unusable, so connecting to it afterwards must give a nonzero
        ' exit code.
        Assert.NotEqual(0, work.Run("connect", id).Code)
    End Sub

    <Fact>
    Public Sub ConnectWithoutAnIdIsRefused()
        Dim result = work.Run("connect")

        Assert.Contains("Error: connection id not specified.", result.Output)
        Assert.Equal(1, result.Code)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        work.Dispose()
    End Sub
End Class
