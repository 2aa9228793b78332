''' <summary>
''' Runs the program's parse commands on model files written into each test's own workspace. The
''' tests check the parameter and mass property listings, the reported status and the exit code,
''' including the refusal when no part file is given.
''' </summary>
Public Class ParseTests
    Implements IDisposable

    Private ReadOnly work As New Workspace()

    ''' <summary>
    ''' xUnit creates a new instance for each test, so every test starts from a workspace of its own
    ''' that holds bracket.prt, and Dispose releases it afterwards.
    ''' </summary>
    Public Sub New()
        work.Write("bracket.prt", Workspace.Bracket)
    End Sub

    <Fact>
    Public Sub ParseListsTheParametersThatCanBeChanged()
        Assert.Equal(0, work.Run("parse", "bracket.prt", "creocmd", Workspace.Creo).Code)

        Dim listed = work.Listed("Parameters")
        ' Assert.Equal compares these sequences in order, so the listing must keep this order of
        ' parameters, not only the same names.
        Assert.Equal({"LENGTH", "HOLES", "FINISH", "HOLLOW"}, listed.Keys)
        Assert.Equal({"100.5", "4", "painted", "False"}, listed.Values)
        ' Plain parse lists no mass properties, while the parseout test below expects 16 entries
        ' there.
        Assert.Empty(work.Listed("Mass_Properties"))
        Assert.Equal("Success", work.Status())
    End Sub

    <Fact>
    Public Sub ParseoutListsMassPropertiesAndEveryParameterOfANumberedVersion()
        ' A name that ends in a version number (.3) must be accepted as the part file itself.
        work.Write("frame.prt.3", Workspace.Bracket)

        Assert.Equal(0, work.Run("parseout", "frame.prt.3", "creocmd", Workspace.Creo).Code)

        Dim mass = work.Listed("Mass_Properties")
        Assert.Equal(16, mass.Count)
        Assert.Equal({"12000", "5000", "0.5", "6000", "50", "10", "1", "1", "2", "3", "4", "5", "6", "7", "8", "9"}, mass.Values)
        ' Parseout also lists THICKNESS and AREA, which plain parse leaves out of its listing.
        Assert.Equal({"LENGTH", "HOLES", "FINISH", "HOLLOW", "THICKNESS", "AREA"}, work.Listed("Parameters").Keys)
    End Sub

    <Fact>
    Public Sub ParsepostWritesWhatParseoutDoesAndLeavesTheSessionRunning()
        Assert.Equal(0, work.Run("parseout", "bracket.prt", "creocmd", Workspace.Creo).Code)
        Dim parseout As String = work.Read("ParametersList.xml")
        Dim id As String = work.StartSession()

        Assert.Equal(0, work.Run("parsepost", "bracket.prt", "connectid", id).Code)

        ' Parsepost, run through the connection, must write a ParametersList.xml identical to the
        ' one parseout wrote. The connect after it then shows that the session still accepts
        ' connections.
        Assert.Equal(parseout, work.Read("ParametersList.xml"))
        Assert.Equal(0, work.Run("connect", id).Code)
    End Sub

    <Fact>
    Public Sub ParseWithoutAPartFileIsRefused()
        Dim result = work.Run("parse")

        Assert.Contains("Error: part file not specified.", result.Output)
        Assert.Equal(1, result.Code)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        work.Dispose()
    End Sub
End Class
