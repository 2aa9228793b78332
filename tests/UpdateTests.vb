Imports System.IO

''' <summary>
''' Each test method runs on its own instance, so the constructor and Dispose give every test a
''' fresh temporary folder holding only the unmodified bracket model.
''' </summary>
Public Class UpdateTests
    Implements IDisposable

    Private ReadOnly work As New Workspace()

    Public Sub New()
        work.Write("bracket.prt", Workspace.Bracket)
    End Sub

    Private Sub WriteParams(portal As String, file As String, parameters As String)
        ' The portal argument is inserted as raw attribute text, for example cadformat="step"
        ' updateasm="yes", and parameters as raw Parameter elements inside the single File
        ' element.
        work.Write("params.xml", "<Portal " & portal & "><File name=""" & file & """>" & parameters & "</File></Portal>")
    End Sub

    <Fact>
    Public Sub UpdateSavesTheNewValuesAndExportsGeometryAndImage()
        ' Every new value differs from the one in Bracket (100.5, 4, painted, false), so each
        ' Contains below proves a change for the Real, Integer, String and Boolean types.
        WriteParams("cadformat=""step""", "bracket.prt", "<Parameter name=""LENGTH"">120.25</Parameter><Parameter name=""HOLES"">6</Parameter>" &
                    "<Parameter name=""FINISH"">glossy</Parameter><Parameter name=""HOLLOW"">true</Parameter>")

        Assert.Equal(0, work.Run("update", "params.xml", "creocmd", Workspace.Creo).Code)

        Assert.Contains(">120.25</Parameter>", work.Read("bracket.prt"))
        Assert.Contains(">6</Parameter>", work.Read("bracket.prt"))
        Assert.Contains(">glossy</Parameter>", work.Read("bracket.prt"))
        Assert.Contains(">true</Parameter>", work.Read("bracket.prt"))
        ' The step format produces bracket.stp next to the model, and the export records the
        ' updated values.
        Assert.Contains("LENGTH = 120.25", work.Read("bracket.stp"))
        Assert.Contains("HOLES = 6", work.Read("bracket.stp"))
        Assert.True(File.Exists(Path.Combine(work.Folder, "bracket.jpg")))
        Assert.Equal("Success", work.Status())
    End Sub

    <Fact>
    Public Sub UpdateThroughAStartedSessionLeavesItRunning()
        WriteParams("cadformat=""iges""", "bracket.prt", "<Parameter name=""HOLES"">8</Parameter>")
        Dim id As String = work.StartSession()

        ' The trailing "surfaces" argument reaches the IGES export, which records it as "surfaces
        ' True".
        Assert.Equal(0, work.Run("update", "params.xml", "connectid", id, "surfaces").Code)

        Assert.Contains("surfaces True", work.Read("bracket.igs"))
        ' A zero exit from connect with the same id shows the update did not end the session.
        Assert.Equal(0, work.Run("connect", id).Code)
    End Sub

    <Fact>
    Public Sub AnAssemblyIsUpdatedOnlyWhenThePortalAsksAndExportedEitherWay()
        work.Write("frame.asm", Workspace.Bracket)
        WriteParams("cadformat=""step""", "frame.asm", "<Parameter name=""HOLES"">6</Parameter>")

        Assert.Equal(0, work.Run("update", "params.xml", "creocmd", Workspace.Creo).Code)
        ' Without updateasm the assembly file stays byte-for-byte equal to Bracket, yet it is
        ' still exported, with the original HOLES = 4.
        Assert.Equal(Workspace.Bracket, work.Read("frame.asm"))
        Assert.Contains("HOLES = 4", work.Read("frame.stp"))

        WriteParams("cadformat=""step"" updateasm=""yes""", "frame.asm", "<Parameter name=""HOLES"">6</Parameter>")
        Assert.Equal(0, work.Run("update", "params.xml", "creocmd", Workspace.Creo).Code)
        Assert.Contains("HOLES = 6", work.Read("frame.stp"))
    End Sub

    <Theory>
    <InlineData("<Parameter name=""LENGTH"">130</Parameter><Parameter name=""WIDTH"">5</Parameter>")>
    <InlineData("<Parameter name=""LENGTH"">130</Parameter><Parameter name=""THICKNESS"">3</Parameter>")>
    <InlineData("<Parameter name=""LENGTH"">20</Parameter>")>
    Public Sub AParameterThatCannotBeSetFailsAndLeavesTheModelUnchanged(parameters As String)
        WriteParams("cadformat=""step""", "bracket.prt", parameters)
        Dim id As String = work.StartSession()

        Assert.Equal(1, work.Run("update", "params.xml", "connectid", id).Code)

        Assert.Equal(Workspace.Bracket, work.Read("bracket.prt"))
        Assert.Equal("Failure", work.Status())
    End Sub

    ''' <summary>
    ''' Ends any sessions the test started and removes the folder.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        work.Dispose()
    End Sub
End Class
