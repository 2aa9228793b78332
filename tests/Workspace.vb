Imports System.IO
Imports System.Xml.Linq

''' <summary>A temporary working folder in which the program runs under Mono; it ends the sessions that its tests start.</summary>
Public Class Workspace
    Implements IDisposable

    ' tests/bin/<configuration>/net10.0/
    Private Shared ReadOnly TestOutput As New DirectoryInfo(AppContext.BaseDirectory)
    ''' <summary>
    ''' Four parents up from net10.0 pass the configuration folder, bin and tests, and reach the
    ''' repository root.
    ''' </summary>
    Private Shared ReadOnly Root As String = TestOutput.Parent.Parent.Parent.Parent.FullName
    ''' <summary>
    ''' TestOutput.Parent.Name is the configuration, so the tests run the program built in the same
    ''' configuration for net48.
    ''' </summary>
    Private Shared ReadOnly Exe As String = Path.Combine(Root, "src", "bin", TestOutput.Parent.Name, "net48", "HEEDSCreoParametricInterface.exe")
    Public Shared ReadOnly Creo As String = Path.Combine(Root, "stubs", "creo")

    ''' <summary>
    ''' Tests compare model files with this exact text to detect an untouched model. Its attributes
    ''' (min, locked, driver) give parameters that the program must refuse to change.
    ''' </summary>
    Public Const Bracket As String =
        "<Model>
  <Parameter name=""LENGTH"" type=""Real"" units=""mm"" min=""50"">100.5</Parameter>
  <Parameter name=""HOLES"" type=""Integer"">4</Parameter>
  <Parameter name=""FINISH"" type=""String"">painted</Parameter>
  <Parameter name=""HOLLOW"" type=""Boolean"">false</Parameter>
  <Parameter name=""THICKNESS"" type=""Real"" locked=""true"">2</Parameter>
  <Parameter name=""AREA"" type=""Real"" driver=""relation"">400</Parameter>
  <Parameter name=""DESCRIPTION"" type=""String"">bracket</Parameter>
  <Parameter name=""MODELED_BY"" type=""String"">me</Parameter>
  <Parameter name=""PTC_COMMON_NAME"" type=""String"">bracket</Parameter>
  <MassProperty name=""Volume"">12000</MassProperty>
  <MassProperty name=""SurfaceArea"">5000</MassProperty>
  <MassProperty name=""Density"">0.5</MassProperty>
  <MassProperty name=""Mass"">6000</MassProperty>
  <MassProperty name=""GravityCenter"">50 10 1</MassProperty>
  <MassProperty name=""CoordSysInertiaTensor"">1 0 0 0 2 0 0 0 3</MassProperty>
  <MassProperty name=""CenterGravityInertiaTensor"">4 0 0 0 5 0 0 0 6</MassProperty>
  <MassProperty name=""PrincipalMoments"">7 8 9</MassProperty>
</Model>"

    ''' <summary>
    ''' Each instance creates its own uniquely named temporary folder.
    ''' </summary>
    Public ReadOnly Folder As String = Directory.CreateTempSubdirectory("creo-cli-").FullName
    Private ReadOnly sessions As New List(Of String)

    Public Function Run(ParamArray args() As String) As (Code As Integer, Output As String)
        ' With the working directory set to Folder, the program's relative files, such as
        ' CreoConnection.txt and CreoStatus.txt, are written here, where Read and Status find
        ' them.
        Dim info As New ProcessStartInfo("mono") With {.WorkingDirectory = Folder, .RedirectStandardOutput = True}
        info.ArgumentList.Add(Exe)
        For Each arg As String In args
            info.ArgumentList.Add(arg)
        Next
        ' The variable is set only in the child process's environment.
        info.Environment("PRO_COMM_MSG_EXE") = "pro_comm_msg.exe"
        Using proc As Process = Process.Start(info)
            ' A session process that held the program's output open would keep this from ending.
            Dim reading As Task(Of String) = proc.StandardOutput.ReadToEndAsync()
            ' After 60 seconds the test fails instead of hanging. WaitForExit then makes ExitCode
            ' available.
            Assert.True(reading.Wait(60000), "the program's output is still open")
            proc.WaitForExit()
            Return (proc.ExitCode, reading.Result)
        End Using
    End Function

    ''' <summary>Starts a session with the program's "start" and returns its id.</summary>
    Public Function StartSession() As String
        Assert.Equal(0, Run("start", "creocmd", Creo).Code)
        ' "start" writes the session id to CreoConnection.txt. Trim drops any surrounding
        ' whitespace or newline.
        Dim id As String = Read("CreoConnection.txt").Trim()
        sessions.Add(id)
        Return id
    End Function

    Public Function Read(name As String) As String
        Return File.ReadAllText(Path.Combine(Folder, name))
    End Function

    Public Sub Write(name As String, text As String)
        File.WriteAllText(Path.Combine(Folder, name), text)
    End Sub

    Public Function Status() As String
        ' Holds the last run's outcome, such as "Success" or "Failure" in these tests.
        Return Read("CreoStatus.txt").Trim()
    End Function

    ''' <summary>The Parameter elements under section (Parameters or Mass_Properties) of ParametersList.xml, name to value.</summary>
    Public Function Listed(section As String) As Dictionary(Of String, String)
        ' Descendants matches section at any depth and then takes only its direct Parameter
        ' children. ToDictionary throws if two parameters share a name.
        Return XDocument.Load(Path.Combine(Folder, "ParametersList.xml")).Descendants(section).Elements("Parameter").
            ToDictionary(Function(e) e.Attribute("name").Value, Function(e) e.Value)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ends every session started through StartSession before the folder is deleted
        ' recursively.
        For Each id As String In sessions
            Run("end", id)
        Next
        Directory.Delete(Folder, True)
    End Sub
End Class
