' Stand-in for the Creo Parametric VB API (pfcls): sessions. It is not a CAD system. A session is the
' process that Start runs from its command line; a record of it under the temporary folder lets a
' later run connect to it or end it. Options and models in session live as long as the connection.
Imports System.IO

Public Interface IpfcConnectionId
    ReadOnly Property ExternalRep As String
End Interface

Public Class CCpfcConnectionId
    Public Function Create(rep As String) As IpfcConnectionId
        Return New ConnectionId With {.ExternalRep = rep}
    End Function
End Class

Friend Class ConnectionId
    Implements IpfcConnectionId
    Public Property ExternalRep As String Implements IpfcConnectionId.ExternalRep
End Class

Public Interface IpfcAsyncConnection
    ReadOnly Property IsRunning As Boolean
    ReadOnly Property Session As IpfcBaseSession
    Function GetConnectionId() As IpfcConnectionId
    Sub [End]()
    Sub Disconnect(timeout As Object)
End Interface

Public Class CCpfcAsyncConnection
    Friend Shared ReadOnly Records As String = Path.Combine(Path.GetTempPath(), "pfcls-sessions")

    ''' <summary>Runs cmdLine (a program, quoted where it holds spaces, and its options) as the session.</summary>
    Public Function Start(cmdLine As String, textDir As String) As IpfcAsyncConnection
        Dim line As String = cmdLine.Trim()
        Dim split As Integer = If(line.StartsWith(""""), line.IndexOf(""""c, 1) + 1, line.IndexOf(" "c))
        If split <= 0 Then split = line.Length
        Dim info As New ProcessStartInfo(line.Substring(0, split).Trim(""""c), line.Substring(split).Trim()) With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Dim proc As Process = Process.Start(info)
        Dim id As String = Guid.NewGuid().ToString("N")
        Directory.CreateDirectory(Records)
        File.WriteAllText(Path.Combine(Records, id), proc.Id & " " & proc.StartTime.Ticks)
        Return New AsyncConnection(id, proc.Id, proc.StartTime.Ticks)
    End Function

    ''' <summary>Joins a session that Start recorded; any other id fails.</summary>
    Public Function ConnectById(id As IpfcConnectionId, host As Object, timeout As Object) As IpfcAsyncConnection
        Dim rep As String = id.ExternalRep
        If rep = "" OrElse Path.GetFileName(rep) <> rep OrElse Not File.Exists(Path.Combine(Records, rep)) Then
            Throw New Exception("pfcExceptions::XToolkitNotFound")
        End If
        Dim fields() As String = File.ReadAllText(Path.Combine(Records, rep)).Split(" "c)
        Return New AsyncConnection(rep, CInt(fields(0)), CLng(fields(1)))
    End Function
End Class

Friend Class AsyncConnection
    Implements IpfcAsyncConnection

    Private ReadOnly id As String
    Private ReadOnly pid As Integer
    Private ReadOnly startTicks As Long
    Private ReadOnly baseSession As New BaseSession()
    Private ended As Boolean

    Public Sub New(id As String, pid As Integer, startTicks As Long)
        Me.id = id
        Me.pid = pid
        Me.startTicks = startTicks
    End Sub

    ''' <summary>The recorded process, or Nothing once it has ended. A process that reuses its id started at another
    ''' time: the start times that two runs read of one process differ by a few milliseconds.</summary>
    Private Function SessionProcess() As Process
        Try
            Dim proc As Process = Process.GetProcessById(pid)
            If Not proc.HasExited AndAlso Math.Abs(proc.StartTime.Ticks - startTicks) < TimeSpan.TicksPerSecond Then Return proc
        Catch ex As ArgumentException
        Catch ex As InvalidOperationException
        End Try
        Return Nothing
    End Function

    Public ReadOnly Property IsRunning As Boolean Implements IpfcAsyncConnection.IsRunning
        Get
            Return Not ended AndAlso SessionProcess() IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property Session As IpfcBaseSession Implements IpfcAsyncConnection.Session
        Get
            Return baseSession
        End Get
    End Property

    Public Function GetConnectionId() As IpfcConnectionId Implements IpfcAsyncConnection.GetConnectionId
        Return New ConnectionId With {.ExternalRep = id}
    End Function

    Public Sub [End]() Implements IpfcAsyncConnection.End
        Dim proc As Process = SessionProcess()
        If proc IsNot Nothing Then
            proc.Kill()
            proc.WaitForExit(10000)
        End If
        File.Delete(Path.Combine(CCpfcAsyncConnection.Records, id))
        ended = True
    End Sub

    Public Sub Disconnect(timeout As Object) Implements IpfcAsyncConnection.Disconnect
        If Not IsRunning Then Throw New Exception("pfcExceptions::XToolkitNotFound")
    End Sub
End Class

Public Interface IpfcBaseSession
    Sub ChangeDirectory(path As String)
    Function RetrieveModelWithOpts(descr As IpfcModelDescriptor, opts As IpfcRetrieveModelOptions) As IpfcModel
    Sub SetConfigOption(name As String, value As String)
    Function GetConfigOption(name As String) As Object
    Sub ExportCurrentRasterImage(fileName As String, instructions As IpfcRasterImageExportInstructions)
End Interface

Friend Class BaseSession
    Implements IpfcBaseSession

    Friend Folder As String = Directory.GetCurrentDirectory()
    Friend CurrentModel As Model
    Friend ReadOnly Models As New Dictionary(Of String, Model)
    Private ReadOnly options As New Dictionary(Of String, String)

    Public Sub ChangeDirectory(path As String) Implements IpfcBaseSession.ChangeDirectory
        Folder = IO.Path.Combine(Folder, path)
    End Sub

    ''' <summary>Returns the model in session, else reads the file of that name or its highest numbered version (name.N).</summary>
    Public Function RetrieveModelWithOpts(descr As IpfcModelDescriptor, opts As IpfcRetrieveModelOptions) As IpfcModel Implements IpfcBaseSession.RetrieveModelWithOpts
        Dim modelFolder As String = Path.Combine(Folder, descr.Path)
        Dim file As String = Path.Combine(modelFolder, descr.GetFileName())
        If Not IO.File.Exists(file) Then
            Dim version As Integer = -1, n As Integer
            For Each candidate As String In Directory.GetFiles(modelFolder, descr.GetFileName() & ".*")
                If Integer.TryParse(Path.GetExtension(candidate).Substring(1), n) AndAlso n > version Then
                    version = n
                    file = candidate
                End If
            Next
            If version < 0 Then Throw New Exception("pfcExceptions::XToolkitNotFound")
        End If
        If Not Models.ContainsKey(file) Then Models(file) = New Model(Me, descr.GetFileName(), file)
        Return Models(file)
    End Function

    Public Sub SetConfigOption(name As String, value As String) Implements IpfcBaseSession.SetConfigOption
        options(name) = value
    End Sub

    ''' <summary>An option never set comes back as DBNull.Value.</summary>
    Public Function GetConfigOption(name As String) As Object Implements IpfcBaseSession.GetConfigOption
        Return If(options.ContainsKey(name), options(name), DBNull.Value)
    End Function

    ''' <summary>Writes a blank image of the instructions' size and kind: no renderer stands behind it.</summary>
    Public Sub ExportCurrentRasterImage(fileName As String, instructions As IpfcRasterImageExportInstructions) Implements IpfcBaseSession.ExportCurrentRasterImage
        If CurrentModel Is Nothing Then Throw New Exception("pfcExceptions::XToolkitNotFound")
        DirectCast(instructions, RasterImageExportInstructions).Write(Path.Combine(Folder, fileName))
    End Sub
End Class
