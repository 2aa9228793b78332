Option Explicit On
Imports pfcls

Module Module1

    ' This VB.NET program uses the Creo Parametric VB API asynchronous connection
    ' to develop a Custom Interface to communicate parameter values
    ' to and from an external optimization application like HEEDS MDO.

    ' For more information, see the appropriate Help files supplied
    ' with the heedsifcreocommon.ipk MDO Installation Package.

    '
    ' Useage:
    '
    '  Inputs: args(1) = "start", "creocmd", "creo_exe_path"
    '              Starts a Creo Parametric Session with the command given after "creocmd".
    '   or
    '          args(1) = "connect", args(2) = "connection_id"
    '              Connects to an already running Creo Parametric Session with the given connection_id
    '   or
    '          args(1) = "end", args(2) = "connection_id"
    '              Connects to an already running Creo Parametric Session with the given connection_id and
    '              then ends the Creo Parametric Session
    '   or
    '          args(1) = "update", args(2) = "params_xml_file", ["connectid", "connection_id"],
    '                [cad_export_name_option], [cad_export_assembly_config],
    '                [cad_export_coord_sys], [cad_export_geometry_type]
    '              Connects to a Creo Parametric Session with the connection_id (or starts a new one)
    '              and updates the CAD model file
    '              See also Parameter Update section below for a more detailed explanation of the various
    '              arguments to the update method call
    '   or
    '          args(1) = "parse", args(2) = "partfile"
    '              Starts a Creo Parametric Session and extracts the parameters that can be changed
    '              from the given partfile
    '   or
    '          args(1) = "parseout", args(2) = "partfile"
    '              Starts a Creo Parametric Session and extracts the parameters and mass properties
    '              from the given partfile within the new Creo Parametric Session
    '   or
    '          args(1) = "parsepost", args(2) = "partfile", ["connectid", "connection_id"]
    '              Supersedes the "parse" and "parseout" methods
    '              Connects to a Creo Parametric Session if a connection_id is given and extracts the parameters
    '              from the given partfile within connection_id Creo Parametric Session or a new
    '              Creo Parametric Session and any post regen information e.g. Mass properties information.
    '
    ' Provides the following outputs in the working directory:
    '     "CreoConnection.txt" is the text file that contains the connection id of a newly
    '              started Creo Parametric Session.
    '     "CreoStatus.txt" contains "Success" or "Failure".
    ' Outputs for the parse methods
    '     "ParametersList.xml" contains the parameter information that HEEDS MDO
    '              can parse so as to define the correct variables.
    ' Returns: 0 if successful otherwise non-zero
    '
    ' Parameter Update
    ' ================
    ' For action "update", the optional arguments specify various export options:
    '
    ' "cad_export_name_option"
    '        Specifies the naming convention to be used for exported geometry.
    '        Valid values are:
    '             "id_name"   : generic numeric names
    '             "no_name"   : no geometry name specified
    '             "user_name" : typically the same name used to create the geometry (default)
    '
    ' "cad_export_assembly_config"
    '        Specifies how to export the geometry from an assembly file.
    '        Valid values are:
    '             "assembly - flat file"     : one file containing information
    '                                          for all the parts in the assembly (default)
    '             "assembly - single file"   : all the parts represented in the
    '                                          file will be exported to a single file
    '             "assembly - multi file"    : one file for each part
    '             "assembly - assembly file" : Only one file for the assembly will be exported
    '        in contrast, "part" generates a single file for a single part
    '
    ' "cad_export_coord_sys"
    '        Coordinate System of the exported geometry. Not used by Creo Parametric, should specify "default".
    '
    ' "cad_export_geometry_type"
    '        Type of geometry to be exported.
    '        Valid values are:
    '             "wireframe" : wireframe geometry
    '             "solid" : solid geometry (default)
    '             "surfaces" : surface geometry
    '             "quilts" : Quilt geometry
    '

    ' Connection Id and Creo Parametric interface
    Private asyncConnection As IpfcAsyncConnection = Nothing
    ''' <summary>
    ''' This is set from the "creocmd" argument and read only by start().
    ''' </summary>
    Private creoCmd As String = ""

    ''' <summary>
    ''' One name and text value, written as a Parameter element under Mass_Properties.
    ''' </summary>
    Public Class MassProp
        Public Property name As String
        Public Property value As String
    End Class

    Public Function Main() As Integer

        'Connection Id
        Dim connection_id As String = ""
        Dim endMsg As String = "Program has ended."
        Dim status As Integer = 0
        Const envVarName As String = "PRO_COMM_MSG_EXE"
        Dim envVarValue As String = getEnvVar(envVarName)

        ' This check runs before any arguments are read and exits without writing CreoStatus.txt.
        If String.IsNullOrEmpty(envVarValue) Then
            Console.WriteLine("Error: Unable to get value of " & envVarName & " environment variable. This variable needs to contain the path to the pro_comm_msg.exe in your Creo Parametric installation.")
            Console.WriteLine("Error: The interface will fail to connect to Creo.")
            Console.WriteLine(endMsg)
            Return 1
        End If

        Console.WriteLine("Info: " & envVarName & "=" & envVarValue)

        Try

            ' Obtain the argument list
            Dim args As String() = System.Environment.GetCommandLineArgs()
            Console.WriteLine("Info: " & args(0) & " input args:")

            ' Show entered arguments
            Dim i As Integer
            If args.GetUpperBound(0) > 0 Then
                For i = 1 To args.GetUpperBound(0)
                    ' Arguments are lowercased only for display. The args array keeps its original
                    ' case.
                    Console.WriteLine(i.ToString & ": " & args(i).ToLower)
                Next i
            End If
            Console.WriteLine("Info: ---------------------")

            ' Ensure the argument list consists of at least two entries (program and method)
            If args.Count < 2 Then
                Console.WriteLine("Error: Expecting the first argument to be ""start"", ""end"", ""parse"", ""parseout"", ""update"", ""parsepost""")
                Console.WriteLine(endMsg)
                Return 1
            End If

            'Method can be "start", "end", "parse", "parseout", "update", "parsepost"
            Dim pos As Integer = 1
            Dim method As String = getArgValueAtPosition(pos, args).ToLower

            ' This returns the first argument equal to method. Because method is args(1), the
            ' result is 1 whenever method is non-empty.
            Dim argPosition As Integer = getArgPosition(method, args)

            ' This is the argument that follows "creocmd", or "" when it is absent or last.
            ' start() refuses to run without it.
            creoCmd = getArgValue("creocmd", args)
            Console.WriteLine("Info: creoCmd=" & creoCmd)

            If method = "start" Then

                ' The session is left running. Its id is in CreoConnection.txt for later
                ' "connect", "end" or "connectid" calls.
                status = start(connection_id)
                If status = 0 Then
                    status = disconnect()
                End If

            ElseIf method = "connect" Then

                ' Connect to Creo Parametric with connection_id

                connection_id = getArgValue("connect", args)
                If String.IsNullOrEmpty(connection_id) Then
                    Console.WriteLine("Error: connection id not specified.")
                    Console.WriteLine(endMsg)
                    Return 1
                End If

                status = connect(connection_id)
                If status = 0 Then
                    status = disconnect()
                End If

            ElseIf method = "end" Then

                ' Connect to Creo Parametric with connection_id and then end the Creo application.

                connection_id = getArgValue("end", args)
                If String.IsNullOrEmpty(connection_id) Then
                    Console.WriteLine("Error: connection id not specified.")
                    Console.WriteLine("Error: Expecting at least 2 arguments: ""end"", ""connection id""")
                    Console.WriteLine(endMsg)
                    Return 1
                End If

                status = connect(connection_id)
                If status = 0 Then
                    status = connectEnd()
                End If

            ElseIf method = "parse" Or method = "parseout" Or method = "parsepost" Then

                ' Read the CAD file name from the next input
                pos = argPosition + 1
                Dim partfile As String = getArgValueAtPosition(pos, args)
                If String.IsNullOrEmpty(partfile) Then
                    Console.WriteLine("Error: part file not specified.")
                    Console.WriteLine(endMsg)
                    Return 1
                End If

                connection_id = ""
                If method = "parsepost" Then

                    'Get the connection Id
                    Dim connectIdPos As Integer = getArgPosition("connectid", args)
                    ' When "connectid" is absent or is the last argument, connection_id stays ""
                    ' and a new session is started and then ended.
                    If connectIdPos > 0 Then
                        pos = connectIdPos + 1
                        connection_id = getArgValueAtPosition(pos, args)
                    End If

                End If

                status = extractParameters(method, partfile, connection_id)

            ElseIf method = "update" Then

                ' Parse the minimum number of arguments for "update" processing and
                ' set defaults for optional arguments that are not supplied on the input
                ' against the expected inputs to this section.

                If args.Count < 2 Then
                    Console.WriteLine(
                        "Error: Expecting at least 2 arguments: ""update"", params xml filename, " _
                        & "[connectid, cad export name option, cad export assembly config, cad export coord sys," _
                        & " cad export geometry type]"
                    )
                    Console.WriteLine(endMsg)
                    Return 1
                End If

                ' Read the params_xml_file name from the next input
                Dim paramsfile As String
                pos = argPosition + 1
                paramsfile = getArgValueAtPosition(pos, args)
                If String.IsNullOrEmpty(paramsfile) Then
                    Console.WriteLine("Error: params xml filename not specified.")
                    Console.WriteLine(endMsg)
                    Return 1
                End If
                ' A relative name is retried against the current directory. The error message
                ' shows the argument as given.
                If My.Computer.FileSystem.FileExists(paramsfile) = False Then
                    paramsfile = CurDir() & "\" & paramsfile
                    If My.Computer.FileSystem.FileExists(paramsfile) = False Then
                        Console.WriteLine("Error: Could not find " & args(pos) & ".")
                        Console.WriteLine(endMsg)
                        Return 1
                    End If
                End If

                ' No command-line argument changes the image format.
                Dim rasterFormat As String = "jpeg"
                Dim exportNameOption As String = "user_name"
                Dim exportAssemblyConfig As String = "assembly - flat file"
                Dim exportCoordSys As String = "default"
                Dim exportGeomType As String = "solid"

                connection_id = ""

                'Get the exportNameOption
                If argExists("no_name", args) Then
                    exportNameOption = "no_name"
                ElseIf argExists("user_name", args) Then
                    exportNameOption = "user_name"
                ElseIf argExists("id_name", args) Then
                    exportNameOption = "id_name"
                End If

                'Get the exportAssembly config
                If argExists("part", args) Then
                    exportAssemblyConfig = "part"
                ElseIf argExists("assembly - flat file", args) Then
                    exportAssemblyConfig = "assembly - flat file"
                ElseIf argExists("assembly - single file", args) Then
                    exportAssemblyConfig = "assembly - single file"
                ElseIf argExists("assembly - multi file", args) Then
                    exportAssemblyConfig = "assembly - multi file"
                ElseIf argExists("assembly - assembly file", args) Then
                    exportAssemblyConfig = "assembly - assembly file"
                End If

                'Get the coordinate system
                ' Note no argument default is required right now, but better safe then sorry
                If argExists("default", args) Then
                    exportCoordSys = "default"
                End If

                'Get the exportGeomType
                If argExists("wireframe", args) Then
                    exportGeomType = "wireframe"
                ElseIf argExists("solid", args) Then
                    exportGeomType = "solid"
                ElseIf argExists("surfaces", args) Then
                    exportGeomType = "surfaces"
                ElseIf argExists("quilts", args) Then
                    exportGeomType = "quilts"
                End If

                'Get the connectId
                Dim connectIdPos As Integer = getArgPosition("connectid", args)
                ' An empty id here makes updateModel start its own session and end it afterwards.
                If argExists("connectid", args) Then
                    pos = connectIdPos + 1
                    connection_id = getArgValueAtPosition(pos, args)
                End If

                'Perform parameters update and CAD model export
                status = updateModel(paramsfile, rasterFormat,
                     exportNameOption, exportAssemblyConfig,
                     exportCoordSys, exportGeomType, connection_id)

            Else

                Console.WriteLine("Error: Expecting the first argument to be ""start"", ""end"", ""parse"", ""parseout"", ""update"", ""parsepost""")
                Console.WriteLine(endMsg)
                Return 1

            End If

            ' CreoStatus.txt is written only when control reaches here. The exception path and the
            ' early Return 1 exits leave the file untouched.
            If status = 0 Then 'success
                Dim writer As System.IO.StreamWriter = My.Computer.FileSystem.OpenTextFileWriter("CreoStatus.txt", False)
                writer.WriteLine("Success")
                writer.Close()
            Else
                Dim writer As System.IO.StreamWriter = My.Computer.FileSystem.OpenTextFileWriter("CreoStatus.txt", False)
                writer.WriteLine("Failure")
                writer.Close()
            End If

            ' After "end", connectEnd leaves asyncConnection set, so this disconnect runs against
            ' an ended session. Its exception is ignored and the returned status is unchanged.
            If Not asyncConnection Is Nothing Then
                Try
                    disconnect()
                Catch ex As Exception
                    'Note: Ignoring any exceptions generated during program termination and calling of the disconnect()
                End Try
            End If

            Console.WriteLine(endMsg)
            Return status

        Catch ex As Exception

            'Aborting execution
            standardExceptionMessage(True, ex)

            If Not asyncConnection Is Nothing Then
                Try
                    disconnect()
                Catch inner_ex As Exception
                    'Note: Ignoring any exceptions generated during program termination and calling of the disconnect() routine
                End Try
            End If

            Console.WriteLine(endMsg)
            Return 1

        End Try

    End Function

    ''' <summary>
    ''' Index 0, the program path, is never matched. Both sides are lowercased, and the first match
    ''' wins.
    ''' </summary>
    Public Function getArgPosition(ByRef argName As String, ByRef argv() As String) As Integer

        ' Input: argv = arguments array
        ' Input: argName = unique input argument name
        ' Returns: the argument position or -1 if not found

        If argv.GetUpperBound(0) > 0 Then
            Dim i As Integer
            For i = 1 To argv.GetUpperBound(0)
                If (argv(i).ToLower = argName.ToLower) Then
                    Return i
                End If
            Next i
        End If
        ' Otherwise
        Return -1

    End Function

    Public Function argExists(ByRef argName As String, ByRef argv() As String) As Boolean

        ' Input: argv = arguments array
        ' Input: argName = unique input argument name
        ' Returns: True or False

        Dim pos As Integer = getArgPosition(argName, argv)
        If (pos > -1) Then
            Return True
        End If
        ' Otherwise
        Return False

    End Function

    Public Function getArgValue(ByRef argName As String, ByRef argv() As String) As String

        ' Input: argv = arguments array
        ' Input: argName = unique input argument name
        ' Returns: the argument value or "" if not found.

        Dim pos As Integer = getArgPosition(argName, argv)
        ' The pos < upper bound test guarantees an element follows. For {exe, "start", "creocmd"}
        ' the result is "".
        If (pos > -1 And pos < argv.GetUpperBound(0)) Then

            ' Here we assume that argument value occurs immediately after the argName

            Return argv(pos + 1)
        End If

        ' Otherwise
        Return ""

    End Function

    Public Function getArgValueAtPosition(ByRef iarg As Integer, ByRef argv() As String) As String

        ' Input: argv = arguments array
        ' Input: iarg = position of input argument in argument array
        ' Returns: the argument value or "" if not found.

        If (iarg > -1 And iarg <= argv.GetUpperBound(0)) Then
            Return argv(iarg)
        End If
        ' Otherwise
        Return ""

    End Function

    '***********************************************
    'Function to start a Session
    'Returns 0 if successful otherwise 1 or error
    Public Function start(ByRef conIdExt As String) As Integer

        Dim conId As IpfcConnectionId
        Dim pro_async_con As New CCpfcAsyncConnection

        conIdExt = ""

        Try

            'Delete the connection file if exists
            If My.Computer.FileSystem.FileExists("CreoConnection.txt") Then
                My.Computer.FileSystem.DeleteFile("CreoConnection.txt")
            End If

            If String.IsNullOrEmpty(creoCmd) Then
                Console.WriteLine("Error: Unable to get value of the creoCmd argument. This needs to contain the path to the Creo Parametric executable.")
                Return 1
            End If

            Console.WriteLine("Info: creoCmd=" & creoCmd)

            Const optName As String = "HEEDS_CREOPARAMETRIC_OPT"
            Dim optValue As String = getEnvVar(optName)
            If String.IsNullOrEmpty(optValue) Then
                ' These options are appended to creoCmd with a space between them.
                optValue = "-g:no_graphics -i:rpc_input"
            Else
                Console.WriteLine("Info: " & optName & "=" & optValue)
            End If

            Const envVarName As String = "HEEDS_CREOPARAMETRIC_TXT"
            Dim envVarValue As String = getEnvVar(envVarName)
            If String.IsNullOrEmpty(envVarValue) Then
                envVarValue = "."
            Else
                Console.WriteLine("Info: " & envVarName & "=" & envVarValue)
            End If

            Console.WriteLine("Info: Attempting to connect to Creo Parametric with command:" & creoCmd & " " & optValue & ", " & envVarValue)
            ' This sets the module-level connection used by every other routine.
            asyncConnection = pro_async_con.Start(creoCmd & " " & optValue, envVarValue)

            If asyncConnection Is Nothing OrElse Not asyncConnection.IsRunning Then
                Console.WriteLine("Error: Unable to connect to a Creo Parametric Session")
                Return 1
            End If

            Console.WriteLine("Info: Creo Parametric Session Connection successful")

            'Get the connection id
            conId = asyncConnection.GetConnectionId()
            conIdExt = conId.ExternalRep

            Console.WriteLine("Info: Creo connection id = " & conIdExt)

            'Write the connection id to a file
            Dim writer As System.IO.StreamWriter = My.Computer.FileSystem.OpenTextFileWriter("CreoConnection.txt", False)
            writer.WriteLine(conIdExt)
            writer.Close()

        Catch ex As Exception
            ' The license case is recognised by the exact exception message text. The exception is
            ' still rethrown.
            If ex.Message = "pfcExceptions::XToolkitNoLicense" Then
                Console.WriteLine("Error: No Creo Parametric license available")
            End If
            ' A session started here is ended before rethrowing, so a failed start does not leave
            ' a Creo process running.
            If Not asyncConnection Is Nothing AndAlso asyncConnection.IsRunning Then asyncConnection.End()
            Throw

        End Try

        Return 0

    End Function

    'Function to connect to Creo Parametric
    'Returns 0 if successful otherwise 1 or error
    Public Function connect(ByVal conIdExt As String) As Integer

        ' Connects to a running Creo Parametric Session
        Dim pro_async_con As New CCpfcAsyncConnection
        Dim pro_con_id As New CCpfcConnectionId

        Try

            'Connect to the Creo application
            Dim conId As IpfcConnectionId = pro_con_id.Create(conIdExt)

            'Timeout after 10 seconds
            Dim timeout As Object = 10
            ' The timeout is passed as an Object and the unused second argument as DBNull.Value.
            asyncConnection = pro_async_con.ConnectById(conId, DBNull.Value, timeout)

            If asyncConnection Is Nothing OrElse Not asyncConnection.IsRunning Then
                Console.WriteLine("Error: Unable to connect to Creo Session: " & conIdExt)
                Console.WriteLine("Error: asyncConnection Is Nothing OrElse Not asyncConnection.IsRunning")
                Return 1
            End If

            Console.WriteLine("Info: Creo Session Connection successful to session: " & conIdExt)

        Catch ex As Exception
            Console.WriteLine("Error: Exception Unable to connect to Creo Session: " & conIdExt)
            Throw

        End Try

        Return 0

    End Function

    'Function to disconnect a Session
    'Returns 0 if successful otherwise 1 or error
    Public Function disconnect() As Integer

        Try
            'Timeout after 10 seconds
            Dim timeout As Object = 10
            asyncConnection.Disconnect(timeout)
            ' Clearing the field stops Main's final check from disconnecting a second time.
            asyncConnection = Nothing

            Console.WriteLine("Info: Creo Parametric Session Disconnect successful")

        Catch ex As Exception
            Throw

        End Try

        Return 0

    End Function

    'Function to End a Session
    'Returns 0 if successful otherwise 1 or error
    Public Function connectEnd() As Integer

        Try
            ' asyncConnection is not cleared here.
            asyncConnection.End()

            Console.WriteLine("Info: Creo Parametric Session Ended")

        Catch ex As Exception
            Throw

        End Try

        Return 0

    End Function

    ''' <summary>
    ''' This joins the session when conIdExt is given and otherwise starts one. It writes
    ''' ParametersList.xml and erases the model from the session.
    ''' </summary>
    Public Function extractParameters(ByVal action As String, ByVal partfile As String, ByVal conIdExt As String) As Integer

        ' Parse the PTC Creo Parametric model parameters into a "ParametersList.xml" file
        ' The parser ignores the following parameters:
        '       DESCRIPTION
        '       MODELED_BY
        '       PTC_COMMON_NAME
        '       for action "parse", parameters that are locked or driven by a relation
        ' Note: The parameter units are embedded as part of the value.
        ' For actions "parseout" and "parsepost" the mass properties are written as well.

        Dim retrieveModelOptions As IpfcRetrieveModelOptions
        Dim descr As IpfcModelDescriptor
        Dim paramValue As IpfcParamValue
        Dim param As IpfcParameter
        Dim params As IpfcParameters
        Dim currentModel As IpfcModel = Nothing
        Dim baseSession As IpfcBaseSession
        Dim currentOwner As IpfcParameterOwner
        Dim status As Integer = 0

        Dim pro_cad_part_name As String
        Dim pro_cad_part_ext As String
        Dim part_folder As String

        Try

            If conIdExt <> "" Then
                'Connect to Creo Parametric
                status = connect(conIdExt)
                If status <> 0 Then
                    Return status
                End If
            Else
                'Start Creo Parametric and get the connection id
                status = start("")
                If status <> 0 Then
                    Return status
                End If
            End If

            baseSession = asyncConnection.Session

            ' Set the Creo working directory to the current directory
            ' There is an issue with the current directory ( C:\..\bin ) the programs are being run from.
            baseSession.ChangeDirectory(CurDir())

            Dim pro_ret_model_opts As CCpfcRetrieveModelOptions
            pro_ret_model_opts = New CCpfcRetrieveModelOptions
            retrieveModelOptions = pro_ret_model_opts.Create
            retrieveModelOptions.AskUserAboutReps = False

            ' ".prt" and ".asm" names keep their extension. Any other extension is stripped, so
            ' "bracket.prt.3" gives "bracket.prt" and "bracket" stays "bracket".
            pro_cad_part_ext = IO.Path.GetExtension(partfile)
            If String.Compare(pro_cad_part_ext, ".prt", System.StringComparison.InvariantCultureIgnoreCase) = 0 _
              Or String.Compare(pro_cad_part_ext, ".asm", StringComparison.InvariantCultureIgnoreCase) = 0 Then
                pro_cad_part_name = IO.Path.GetFileName(partfile)
            Else
                pro_cad_part_name = IO.Path.GetFileNameWithoutExtension(partfile)
            End If
            Dim pro_model_desc As CCpfcModelDescriptor
            pro_model_desc = New CCpfcModelDescriptor
            descr = pro_model_desc.CreateFromFileName(pro_cad_part_name)

            part_folder = IO.Path.GetDirectoryName(partfile)
            descr.Path = part_folder

            currentModel = baseSession.RetrieveModelWithOpts(descr, retrieveModelOptions)

            If (currentModel Is Nothing) Then
                Throw New Exception("Error: Unable to retrieve model, """ & partfile & """")
            End If

            Dim currentSolid As IpfcSolid
            ' Mass properties are collected only when the model can be used as a solid.
            currentSolid = currentModel

            Dim massPropertyList As New List(Of MassProp)
            If action = "parseout" Or action = "parsepost" Then
                'Get mass properties information
                If Not currentSolid Is Nothing Then
                    Dim currentCG As CpfcPoint3D
                    Dim currentMassProp As IpfcMassProperty = currentSolid.GetMassProperty(Nothing)

                    currentCG = currentMassProp.GravityCenter
                    Dim currentName, currentValue As String

                    currentName = "VOLUME"
                    ' ToString uses the current culture, so the decimal separator in the XML
                    ' follows the machine's locale.
                    currentValue = currentMassProp.Volume.ToString
                    massPropertyList.Add(New MassProp() With {.name = currentName, .value = currentValue})

                    currentName = "SURFACE AREA"
                    currentValue = currentMassProp.SurfaceArea.ToString
                    massPropertyList.Add(New MassProp() With {.name = currentName, .value = currentValue})

                    currentName = "DENSITY"
                    currentValue = currentMassProp.Density.ToString
                    massPropertyList.Add(New MassProp() With {.name = currentName, .value = currentValue})

                    currentName = "MASS"
                    currentValue = currentMassProp.Mass.ToString
                    massPropertyList.Add(New MassProp() With {.name = currentName, .value = currentValue})

                    currentName = "CENTER OF GRAVITY X"
                    currentValue = currentCG(0).ToString
                    massPropertyList.Add(New MassProp() With {.name = currentName, .value = currentValue})

                    currentName = "CENTER OF GRAVITY Y"
                    currentValue = currentCG(1).ToString
                    massPropertyList.Add(New MassProp() With {.name = currentName, .value = currentValue})

                    currentName = "CENTER OF GRAVITY Z"
                    currentValue = currentCG(2).ToString
                    massPropertyList.Add(New MassProp() With {.name = currentName, .value = currentValue})

                    currentName = "INERTIA TENSOR Ixx"
                    ' Only the diagonal terms of each inertia tensor are written.
                    currentValue = currentMassProp.CoordSysInertiaTensor(0, 0).ToString
                    massPropertyList.Add(New MassProp() With {.name = currentName, .value = currentValue})

                    currentName = "INERTIA TENSOR Iyy"
                    currentValue = currentMassProp.CoordSysInertiaTensor(1, 1).ToString
                    massPropertyList.Add(New MassProp() With {.name = currentName, .value = currentValue})

                    currentName = "INERTIA TENSOR Izz"
                    currentValue = currentMassProp.CoordSysInertiaTensor(2, 2).ToString
                    massPropertyList.Add(New MassProp() With {.name = currentName, .value = currentValue})

                    currentName = "INERTIA TENSOR at CG Ixx"
                    currentValue = currentMassProp.CenterGravityInertiaTensor(0, 0).ToString
                    massPropertyList.Add(New MassProp() With {.name = currentName, .value = currentValue})

                    currentName = "INERTIA TENSOR at CG Iyy"
                    currentValue = currentMassProp.CenterGravityInertiaTensor(1, 1).ToString
                    massPropertyList.Add(New MassProp() With {.name = currentName, .value = currentValue})

                    currentName = "INERTIA TENSOR at CG Izz"
                    currentValue = currentMassProp.CenterGravityInertiaTensor(2, 2).ToString
                    massPropertyList.Add(New MassProp() With {.name = currentName, .value = currentValue})

                    currentName = "PRINC. MOM. OF INERTIA I1"
                    currentValue = currentMassProp.PrincipalMoments(0).ToString
                    massPropertyList.Add(New MassProp() With {.name = currentName, .value = currentValue})

                    currentName = "PRINC. MOM. OF INERTIA I2"
                    currentValue = currentMassProp.PrincipalMoments(1).ToString
                    massPropertyList.Add(New MassProp() With {.name = currentName, .value = currentValue})

                    currentName = "PRINC. MOM. OF INERTIA I3"
                    currentValue = currentMassProp.PrincipalMoments(2).ToString
                    massPropertyList.Add(New MassProp() With {.name = currentName, .value = currentValue})

                End If
            End If

            'Get the parameter information
            currentOwner = currentModel
            params = currentOwner.ListParams

            ' No ParametersList.xml is written when both lists are empty.
            If massPropertyList.Count = 0 And params.Count = 0 Then Throw New Exception("Current model has no mass properties or parameters")

            'Write the parameter information to the output file ParametersList.xml
            Dim xmlsettings As New System.Xml.XmlWriterSettings
            xmlsettings.Indent = True
            ' ParametersList.xml in the current directory is overwritten. The layout is
            ' Portal(name="CreoParametric") > Mass_Properties > Parameter(name) and Portal >
            ' Parameters > Parameter(name), each holding the value as text.
            Dim xmlwriter As System.Xml.XmlWriter = System.Xml.XmlWriter.Create("ParametersList.xml", xmlsettings)
            xmlwriter.WriteStartElement("Portal")
            xmlwriter.WriteAttributeString("name", "CreoParametric")

            If massPropertyList.Count > 0 Then
                xmlwriter.WriteStartElement("Mass_Properties")
                For Each massProperty As MassProp In massPropertyList
                    If massProperty.name <> "" Then
                        xmlwriter.WriteStartElement("Parameter")
                        xmlwriter.WriteAttributeString("name", massProperty.name)
                        xmlwriter.WriteString(massProperty.value)
                        xmlwriter.WriteEndElement()
                    End If
                Next
                xmlwriter.WriteEndElement()
            End If

            xmlwriter.WriteStartElement("Parameters")
            For Each param In params
                ' These names are compared case-sensitively.
                If param.Name <> "DESCRIPTION" _
                    And param.Name <> "MODELED_BY" _
                    And param.Name <> "PTC_COMMON_NAME" Then
                    ' Only "parse" drops locked and relation-driven parameters. The lock test
                    ' writes each value back into the session model.
                    If action = "parse" Then
                        If paramCannotBeChanged(param, True) Then
                            'Do not parse parameters that cannot be changed
                            Continue For
                        End If
                    End If

                    ' Parameters with units are read as scaled values, so the number written is in
                    ' the parameter's own unit.
                    If param.Units Is Nothing Then
                        paramValue = param.Value
                    Else
                        paramValue = param.GetScaledValue()
                    End If
                    ' In VB, a Nothing string compares equal to "", so parameters of unhandled
                    ' types and empty strings are both skipped.
                    If getValueFromParam(paramValue) <> Nothing And getValueFromParam(paramValue) <> "" Then 'Ignore empty parameters
                        xmlwriter.WriteStartElement("Parameter")
                        xmlwriter.WriteAttributeString("name", param.Name)
                        xmlwriter.WriteString(getValueFromParam(paramValue))
                        xmlwriter.WriteEndElement()
                    End If
                End If
            Next
            xmlwriter.WriteEndElement()
            xmlwriter.WriteEndElement()
            xmlwriter.Close()

            If Not currentModel Is Nothing Then
                ' The model and its dependents are removed from session memory without saving.
                currentModel.EraseWithDependencies()
            End If
            currentModel = Nothing

        Catch ex As Exception

            Console.WriteLine("Current folder: " & CurDir())
            Console.WriteLine("Part file: " & partfile)
            If Not currentModel Is Nothing Then
                currentModel.EraseWithDependencies()
            End If

            ' This ends the session even when it was joined by connection id rather than started
            ' here.
            If Not asyncConnection Is Nothing AndAlso asyncConnection.IsRunning Then asyncConnection.End()

            Throw

        End Try

        If Not baseSession Is Nothing Then
            baseSession = Nothing
        End If

        ' A joined session is only disconnected and stays running. A session started here is
        ' ended.
        If conIdExt <> "" Then
            'Disconnect
            status = disconnect()
            If status <> 0 Then
                Return status
            End If
        Else
            If Not asyncConnection Is Nothing AndAlso asyncConnection.IsRunning Then asyncConnection.End()
        End If

        Return 0

    End Function

    ''' <summary>
    ''' Expects Portal(cadformat, updateasm) &gt; File(name) &gt; Parameter(name) with the value as
    ''' text. It returns 0 after disconnecting or ending the session.
    ''' </summary>
    Public Function updateModel(ByVal paramsfile As String, ByVal rasterFormat As String,
                                ByVal exportNameOption As String, ByVal exportAssemblyConfig As String,
                            ByVal exportCoordSys As String, ByVal exportGeomType As String,
                            ByVal conIdExt As String) As Integer

        'The function updates model(prt, asm) parameters with the values provided and
        'exports geometry as given in the params file.

        'Update and Export parts with issues
        Dim partsWithIssues As New Collection

        Dim status As Integer = 0

        Try

            Dim baseSession As IpfcBaseSession
            Dim paramFileName As String

            If conIdExt <> "" Then
                'Connect to Creo Parametric with conIdExt
                status = connect(conIdExt)
                If status <> 0 Then
                    Return status
                End If
            Else
                'Start Creo Parametric and get the connection id
                status = start("")
                If status <> 0 Then
                    Return status
                End If
            End If

            baseSession = asyncConnection.Session

            ' Set the Creo working directory to the current directory so that
            ' relative paths will be from the working directory.
            ' There is an issue with the current directory ( C:\..\bin ) the programs are being run from.
            baseSession.ChangeDirectory(CurDir())

            ' Set the export config options

            'Set the prt export format(naming convention)
            'Valid values for intf_out_assign_names are id_name, no_name, user_name
            baseSession.SetConfigOption("intf_out_assign_names", exportNameOption)

            ' Without a cadformat attribute no geometry is exported, though the image is still
            ' exported.
            Dim exportFormat As String = "none"
            Dim updateAsm As Boolean = False
            Dim key, value As String
            ' value holds the last name attribute seen and is not cleared between Parameter
            ' elements. A Parameter with no name attribute therefore reuses the previous name.
            value = ""

            'Update models and export geometry as needed
            Dim keyList As New List(Of String)
            keyList.Add("update")
            keyList.Add("export")
            ' The params file is read twice, once per action. Every File element is updated and
            ' saved in the first pass before any geometry or image is exported in the second.
            For Each currentAction As String In keyList

                Using reader As System.Xml.XmlReader = System.Xml.XmlReader.Create(paramsfile)

                While (reader.Read())

                    ' Name matches both start and end tags. End tags have no attributes, so only
                    ' start tags are processed.
                    If reader.Name = "Portal" Then
                        If reader.HasAttributes Then
                            While (reader.MoveToNextAttribute())
                                ' Portal attribute names are lowercased. The File and Parameter
                                ' "name" attribute must be lowercase as written.
                                key = reader.Name.ToLower
                                If key = "cadformat" Then
                                    exportFormat = reader.Value.ToLower
                                ElseIf key = "updateasm" Then
                                    ' updateAsm is only ever set to True and is never reset, even
                                    ' by a later Portal element.
                                    If reader.Value.ToLower = "true" Or reader.Value.ToLower = "yes" Then
                                        updateAsm = True
                                    End If
                                End If
                            End While
                        End If
                    ElseIf reader.Name = "File" Then
                        If reader.HasAttributes Then
                            paramFileName = ""
                            While (reader.MoveToNextAttribute())
                                key = reader.Name
                                If key = "name" Then
                                    paramFileName = reader.Value
                                    Exit While
                                End If
                            End While
                            If paramFileName <> "" Then
                                'Populate the parameters list from the xml param definition file
                                reader.MoveToElement()
                                Dim paramsFound As Boolean = False
                                Dim paramsFromXml As New Dictionary(Of String, String)
                                If reader.ReadToDescendant("Parameter") Then
                                    Do
                                        If reader.HasAttributes Then
                                            While (reader.MoveToNextAttribute())
                                                key = reader.Name
                                                If key = "name" Then value = reader.Value
                                            End While
                                            Dim tmpValue As String = reader.ReadString()
                                            Try
                                                ' Val reads digits with "." as the decimal point,
                                                ' stops at the first character it can't use, and
                                                ' returns 0 when no number leads the text. For
                                                ' example, "12.5mm" gives 12.5. Text that is no
                                                ' number, such as a String or Boolean value, is
                                                ' kept as written by the Catch. The value is then
                                                ' re-formatted in the current culture, so it
                                                ' compares equal to getValueFromParam's
                                                ' DoubleValue.ToString: "10.0" becomes "10", and
                                                ' 12.5 becomes "12,5" under a comma-decimal culture.
                                                Dim d As Double = Val(tmpValue)
                                                If d = 0 And Not IsNumeric(tmpValue) Then Throw New InvalidCastException(tmpValue)
                                                Dim s As String = d.ToString(Globalization.CultureInfo.CurrentCulture)
                                                ' Dictionary.Add throws on a repeated name, and the
                                                ' Catch repeats the Add, so duplicate Parameter
                                                ' names within one File end the update with an
                                                ' exception.
                                                paramsFromXml.Add(value, s)
                                                paramsFound = True
                                            Catch
                                                paramsFromXml.Add(value, tmpValue)
                                                paramsFound = True
                                            End Try
                                        End If
                                    Loop While (reader.ReadToNextSibling("Parameter"))
                                End If

                                'Update the model if parameters are defined in the paramfile and
                                'export all the models
                                If paramsFound Then
                                    Dim retVal As String = updatePart(currentAction, paramFileName, rasterFormat,
                                                    exportFormat, exportAssemblyConfig, exportGeomType,
                                                    asyncConnection, baseSession, paramsFromXml, updateAsm)
                                    If retVal <> "" Then
                                        Throw New Exception(retVal)
                                    End If
                                Else
                                    ' This runs in both passes, so a File with no Parameter
                                    ' children is added once per pass. Such files are exported
                                    ' only by the loop after both passes.
                                    partsWithIssues.Add(paramFileName)
                                End If
                            End If
                        End If
                    End If

                End While
                End Using

            Next ' For Each currentAction

            For Each partsIssue As String In partsWithIssues

                'No parameters were given in the file for this part/asm.
                'Updating model is not required
                'Export geometry with the current parameters

                Dim paramsFromXml As New Dictionary(Of String, String)
                Dim retVal As String = updatePart("export", partsIssue, rasterFormat,
                             exportFormat, exportAssemblyConfig, exportGeomType,
                             asyncConnection, baseSession, paramsFromXml, updateAsm)
                If retVal <> "" Then
                    If Not baseSession Is Nothing Then
                        baseSession = Nothing
                    End If
                    Throw New Exception(retVal)
                End If

            Next

        Catch ex As Exception
            Console.WriteLine("Info: Caught exception in updateModel")
            ' A joined session is disconnected and 1 is returned instead of rethrowing. A session
            ' started here is ended and the exception is rethrown.
            If conIdExt <> "" Then
                Console.WriteLine("Info: Attempting to gracefully disconnect")
                status = disconnect()
                If status = 0 Then
                    'Disconnected but want to return error
                    Console.WriteLine("Info: disconnected cleanly but returning error due to previous error")
                    Return 1
                End If
            Else
                If Not asyncConnection Is Nothing AndAlso asyncConnection.IsRunning Then asyncConnection.End()
            End If
            ' This line also prints on the path where the session was started here and has just
            ' been ended.
            Console.WriteLine("Info: disconnect returned non-zero.  Rethrow exception")
            Throw

        End Try

        If conIdExt <> "" Then
            'Disconnect
            status = disconnect()
            If status <> 0 Then
                Return status
            End If
        Else
            If Not asyncConnection Is Nothing AndAlso asyncConnection.IsRunning Then asyncConnection.End()
        End If

        Return 0

    End Function

    ''' <summary>
    ''' Returns "" on success or an error message. Locked, relation, regeneration and export
    ''' failures are thrown instead.
    ''' </summary>
    Public Function updatePart(ByVal action As String, ByVal partfile As String, ByVal rasterFormat As String, ByVal exportFormat _
                                    As String, ByVal exportAssemblyConfig As String, ByVal exportGeomType As String, ByVal asyncConnection _
                                    As pfcls.IpfcAsyncConnection, ByVal baseSession As pfcls.IpfcBaseSession, ByVal paramsFromXml As Dictionary(Of String, String), ByVal updateAsm As Boolean) As String

        'Updates model parameters and exports geometry, if needed

        Dim retrieveModelOptions As IpfcRetrieveModelOptions
        Dim descr As IpfcModelDescriptor
        Dim newValue As String
        Dim paramValue, oldParamValue As IpfcParamValue
        Dim param As IpfcParameter
        Dim oldUnit As IpfcUnit
        Dim currentModel As IpfcModel = Nothing

        Try

            ' Create the Session objects for the interface
            Dim pro_ret_model_opts As CCpfcRetrieveModelOptions
            pro_ret_model_opts = New CCpfcRetrieveModelOptions
            retrieveModelOptions = pro_ret_model_opts.Create
            retrieveModelOptions.AskUserAboutReps = False

            Dim pro_cad_part_name As String
            Dim pro_cad_part_ext As String = System.IO.Path.GetExtension(partfile)
            ' This uses the same file-name rule as extractParameters: "bracket.prt.3" gives
            ' "bracket.prt".
            If String.Compare(pro_cad_part_ext, ".prt", System.StringComparison.InvariantCultureIgnoreCase) = 0 _
                Or String.Compare(pro_cad_part_ext, ".asm", System.StringComparison.InvariantCultureIgnoreCase) = 0 Then
                pro_cad_part_name = System.IO.Path.GetFileName(partfile)
            Else
                pro_cad_part_name = System.IO.Path.GetFileNameWithoutExtension(partfile)
            End If

            Dim pro_model_desc As CCpfcModelDescriptor
            pro_model_desc = New CCpfcModelDescriptor
            descr = pro_model_desc.CreateFromFileName(pro_cad_part_name)
            Dim part_folder As String = System.IO.Path.GetDirectoryName(partfile)
            descr.Path = part_folder

            Dim savedRegenOption As String = ""

            ' Set the regen option so the Creo Parametric instance doesn't stop execution showing a dialog
            ' box while attempting to regen after a parameter update when the update fails. We will manually
            ' regen using the part.Regenerate function and set the option regardless.
            Dim regenOption As Object = baseSession.GetConfigOption("regen_failure_handling")
            ' An unset option comes back as DBNull. The save and restore happen only when the
            ' option had a value.
            If regenOption.GetType IsNot DBNull.Value.GetType Then
                ' Save the current value so it can be restored after the regeneration
                ' and set the option to resolve mode
                savedRegenOption = regenOption
                baseSession.SetConfigOption("regen_failure_handling",
                        "resolve_mode")
            End If

            currentModel = baseSession.RetrieveModelWithOpts(descr,
                                                             retrieveModelOptions)

            Dim errMsg As String = ""
            If (currentModel Is Nothing) Then
                errMsg = "Error: Unable to retrieve model, """ & partfile
                Return errMsg
            End If

            currentModel.Display()

            Dim currentParameterOwner As IpfcParameterOwner

            currentParameterOwner = currentModel
            ' Get parameters
            Dim params As CpfcParameters
            params = currentParameterOwner.ListParams

            ' Update and export parts
            If action = "update" And (descr.Type <> EpfcModelType.EpfcMDL_ASSEMBLY _
                Or (descr.Type = EpfcModelType.EpfcMDL_ASSEMBLY And updateAsm)) Then
                'Update part (or asm if updateAsm is True)

                Dim paramsInfo As String = ""

                Dim pair As KeyValuePair(Of String, String)
                For Each pair In paramsFromXml
                    ' Any return from this loop leaves earlier parameters changed only in session
                    ' memory. The Catch erases the model, so nothing is saved.
                    param = currentParameterOwner.GetParam(pair.Key)
                    If param Is Nothing Then
                        errMsg = "Error: " & partfile & " does not contain parameter " & pair.Key
                        Return errMsg
                    End If

                    oldUnit = param.Units
                    newValue = paramsFromXml(param.Name)
                    If (oldUnit Is Nothing) Then
                        oldParamValue = param.Value
                    Else
                        oldParamValue = param.GetScaledValue()
                    End If
                    Dim oldValue As String = getValueFromParam(oldParamValue)

                    If oldValue <> newValue Then ' Strings
                        ' The lock test writes the current value back into the parameter before
                        ' the new value is set. A relation-driven parameter is rejected before
                        ' that write.
                        If paramCannotBeChanged(param, False) Then
                            'The parameter is locked or relation driven
                            Throw New Exception("")

                        Else
                            paramsInfo = paramsInfo & "  " & pair.Key & " = " & newValue & vbCrLf
                            ' The new value is converted to the type of the parameter's current
                            ' value. CDbl parses in the current culture, which matches the
                            ' formatting at the XML read. CInt rounds halves to even, so "2.5"
                            ' gives 2 and "3.5" gives 4.
                            paramValue = createParamValue(newValue, getTypeFromParam(param.Value)) 'New Parameter Value Object

                            If oldUnit Is Nothing Then
                                param.Value = paramValue
                            Else
                                ' Setting with the old unit keeps the number in the same unit that
                                ' GetScaledValue read it in.
                                param.SetScaledValue(paramValue, oldUnit)
                            End If

                        End If
                    End If
                Next

                ' Both Else branches return the same message, which includes the case where the
                ' model is not a solid.
                If currentModel.CheckIsSaveAllowed(False) Then

                    Dim currentSolid As IpfcSolid
                    currentSolid = currentModel

                    If Not currentSolid Is Nothing Then
                        ' Bug Fix for random failures 10/18/2012
                        Dim retryCount As Integer = 0
                        Dim maxRetries As Integer = 3
                        Dim doRegen As Boolean
                        Dim doRegenStr As String
                        doRegen = True
                        Const doRegenEnvName As String = "HEEDS_CREOPARAMETRIC_NO_REGEN"
                        doRegenStr = getEnvVar(doRegenEnvName)
                        If Not String.IsNullOrEmpty(doRegenStr) Then
                            doRegenStr = doRegenStr.ToLower
                            ' Any value other than empty, "0" or "no" (case-insensitive), for
                            ' example "1" or "yes", skips Regenerate. The model is still saved.
                            If doRegenStr <> "" And doRegenStr <> "0" And doRegenStr <> "no" Then
                                doRegen = False
                            End If
                        End If

                        Do While retryCount < maxRetries
                            Try
                                If doRegen Then
                                    currentSolid.Regenerate(DBNull.Value)
                                End If

                                ' The saved option is put back before Save, on every attempt that
                                ' reaches this point.
                                If regenOption.GetType IsNot DBNull.Value.GetType _
                                    And Not String.IsNullOrEmpty(savedRegenOption) Then
                                    ' Reset what was saved
                                    baseSession.SetConfigOption("regen_failure_handling",
                                        savedRegenOption)
                                End If

                                currentModel.Save()
                                If (doRegen) Then
                                    If (retryCount = 0) Then
                                        Console.WriteLine(partfile & " was successfully updated.")
                                    Else
                                        Console.WriteLine(partfile & " was successfully updated on retry " & retryCount & ".")
                                    End If
                                Else
                                    Console.WriteLine("Warning: Model regeneration not done.  HEEDS_CREOPARAMETRIC_NO_REGEN=" & doRegenStr)
                                End If
                                ' Setting the counter to the limit is what ends the loop after a
                                ' successful save.
                                retryCount = maxRetries
                            Catch ex As Exception
                                ' Only XToolkitRegenerateAgain is retried, up to maxRetries attempts
                                ' in all. Any other error, or the last attempt's, prints the
                                ' attempted values and rethrows.
                                If ex.Message = "pfcExceptions::XToolkitRegenerateAgain" And retryCount < maxRetries - 1 Then
                                    retryCount = retryCount + 1
                                    Console.WriteLine(vbCrLf & "Info: " & partfile & " solid.Regenerate() error occurred, retry " & retryCount & " ...")
                                Else
                                    Console.WriteLine(vbCrLf & "ERROR: " & partfile & " solid.Regenerate() error occurred.")
                                    Console.WriteLine("This error usually occurs when the combination of geometry parameters selected")
                                    Console.WriteLine("results in an invalid geometry and one or more features cannot regenerate.")
                                    Console.WriteLine("Here are the parameter values attempted for the part regeneration:")
                                    Console.WriteLine(paramsInfo)
                                    Console.WriteLine("Current folder: " & CurDir())
                                    Throw
                                End If
                            End Try
                        Loop
                    Else
                        Return "ERROR: Unable to save due to Digital Rights Management (DRM) restrictions."
                    End If
                Else
                    Return "ERROR: Unable to save due to Digital Rights Management (DRM) restrictions."
                End If
            End If

            If action = "export" Then 'export the part

                Dim exportName As String
                Dim pro_geomflags_create As CCpfcGeometryFlags
                pro_geomflags_create = New CCpfcGeometryFlags
                Dim geometryFlags As IpfcGeometryFlags

                'Export the part geometry
                geometryFlags = pro_geomflags_create.Create

                If exportGeomType = "wireframe" Then
                    geometryFlags.AsWireframe = True
                ElseIf exportGeomType = "solid" Then
                    geometryFlags.AsSolids = True
                ElseIf exportGeomType = "surfaces" Then
                    geometryFlags.AsSurfaces = True
                ElseIf exportGeomType = "quilts" Then
                    geometryFlags.AsQuilts = True
                End If

                ' exportFormat was lowercased when read. Only "iges", "acis", "step" and
                ' "parasolid" export geometry; any other value silently skips it.
                If exportFormat <> "none" And exportFormat <> "" Then
                    Dim exportInstructions As IpfcExport3DInstructions
                    If exportFormat = "iges" Then
                        Dim igesInstructions As IpfcIGES3DNewExportInstructions
                        If exportAssemblyConfig = "assembly - single file" Then
                            ' The first argument follows the assembly option strings: single file
                            ' 1, multi file 2, assembly file 3. "assembly - flat file", "part" and
                            ' anything else give 0.
                            igesInstructions = (New CCpfcIGES3DNewExportInstructions).Create(1, geometryFlags)
                        ElseIf exportAssemblyConfig = "assembly - multi file" Then
                            igesInstructions = (New CCpfcIGES3DNewExportInstructions).Create(2, geometryFlags)
                        ElseIf exportAssemblyConfig = "assembly - assembly file" Then
                            igesInstructions = (New CCpfcIGES3DNewExportInstructions).Create(3, geometryFlags)
                        Else
                            igesInstructions = (New CCpfcIGES3DNewExportInstructions).Create(0, geometryFlags)
                        End If
                        exportInstructions = igesInstructions

                        ' The export is named after the model file without its extension and
                        ' written to the Creo working directory.
                        exportName = System.IO.Path.GetFileNameWithoutExtension(descr.GetFileName())
                        currentModel.Export(exportName, exportInstructions)
                        Console.WriteLine(exportName & " was successfully exported in " & exportFormat & " format.")

                    ElseIf exportFormat = "acis" Then
                        Dim acisInstructions As IpfcACIS3DExportInstructions
                        If exportAssemblyConfig = "assembly - single file" Then
                            acisInstructions = (New CCpfcACIS3DExportInstructions).Create(1, geometryFlags)
                        ElseIf exportAssemblyConfig = "assembly - multi file" Then
                            acisInstructions = (New CCpfcACIS3DExportInstructions).Create(2, geometryFlags)
                        ElseIf exportAssemblyConfig = "assembly - assembly file" Then
                            acisInstructions = (New CCpfcACIS3DExportInstructions).Create(3, geometryFlags)
                        Else
                            acisInstructions = (New CCpfcACIS3DExportInstructions).Create(0, geometryFlags)
                        End If
                        exportInstructions = acisInstructions

                        exportName = System.IO.Path.GetFileNameWithoutExtension(descr.GetFileName())
                        currentModel.Export(exportName, exportInstructions)
                        Console.WriteLine(exportName & " was successfully exported in " & exportFormat & " format.")

                    ElseIf exportFormat = "step" Then
                        Dim stepInstructions As IpfcSTEP3DExportInstructions
                        If exportAssemblyConfig = "assembly - single file" Then
                            stepInstructions = (New CCpfcSTEP3DExportInstructions).Create(1, geometryFlags)
                        ElseIf exportAssemblyConfig = "assembly - multi file" Then
                            stepInstructions = (New CCpfcSTEP3DExportInstructions).Create(2, geometryFlags)
                        ElseIf exportAssemblyConfig = "assembly - assembly file" Then
                            stepInstructions = (New CCpfcSTEP3DExportInstructions).Create(3, geometryFlags)
                        Else
                            stepInstructions = (New CCpfcSTEP3DExportInstructions).Create(0, geometryFlags)
                        End If
                        exportInstructions = stepInstructions

                        exportName = System.IO.Path.GetFileNameWithoutExtension(descr.GetFileName())
                        currentModel.Export(exportName, exportInstructions)
                        Console.WriteLine(exportName & " was successfully exported in " & exportFormat & " format.")

                    ElseIf exportFormat = "parasolid" Then
                        Dim parasolidInstructions As IpfcParaSolid3DExportInstructions
                        If exportAssemblyConfig = "assembly - single file" Then
                            parasolidInstructions = (New CCpfcParaSolid3DExportInstructions).Create(1, geometryFlags)
                        ElseIf exportAssemblyConfig = "assembly - multi file" Then
                            parasolidInstructions = (New CCpfcParaSolid3DExportInstructions).Create(2, geometryFlags)
                        ElseIf exportAssemblyConfig = "assembly - assembly file" Then
                            parasolidInstructions = (New CCpfcParaSolid3DExportInstructions).Create(3, geometryFlags)
                        Else
                            parasolidInstructions = (New CCpfcParaSolid3DExportInstructions).Create(0, geometryFlags)
                        End If
                        exportInstructions = parasolidInstructions

                        exportName = System.IO.Path.GetFileNameWithoutExtension(descr.GetFileName())
                        currentModel.Export(exportName, exportInstructions)
                        Console.WriteLine(exportName & " was successfully exported in " & exportFormat & " format.")

                    End If
                End If

                'Export the raster image
                If rasterFormat <> "none" Then
                    Dim rasterInstructions As IpfcRasterImageExportInstructions
                    ' Fix papersize, height and width
                    Dim width As Double = 7.5
                    Dim height As Double = 10
                    Dim imageDPI As EpfcDotsPerInch = EpfcDotsPerInch.EpfcRASTERDPI_100
                    Dim imageDepth As EpfcRasterDepth = EpfcRasterDepth.EpfcRASTER_DEPTH_24
                    Dim ImageFileExt As String

                    ' Main always passes "jpeg". Any value not listed falls through to EPS.
                    If rasterFormat = "bmp" Then
                        Dim bmpInstructions As IpfcBitmapImageExportInstructions
                        ' Create takes height before width.
                        bmpInstructions = (New CCpfcBitmapImageExportInstructions).Create(height, width)
                        rasterInstructions = bmpInstructions
                        ImageFileExt = ".bmp"

                    ElseIf rasterFormat = "tiff" Then
                        Dim tiffInstructions As IpfcTIFFImageExportInstructions
                        tiffInstructions = (New CCpfcTIFFImageExportInstructions).Create(height, width)
                        rasterInstructions = tiffInstructions
                        ImageFileExt = ".tiff"

                    ElseIf rasterFormat = "jpeg" Then
                        Dim jpegInstructions As IpfcJPEGImageExportInstructions
                        jpegInstructions = (New CCpfcJPEGImageExportInstructions).Create(height, width)
                        rasterInstructions = jpegInstructions
                        ImageFileExt = ".jpg"

                    Else
                        Dim epsInstructions As IpfcEPSImageExportInstructions
                        epsInstructions = (New CCpfcEPSImageExportInstructions).Create(height, width)
                        rasterInstructions = epsInstructions
                        ImageFileExt = ".eps"

                    End If

                    rasterInstructions.DotsPerInch = imageDPI
                    rasterInstructions.ImageDepth = imageDepth
                    ' Display the model before exporting the current raster image
                    currentModel.Display()
                    exportName = System.IO.Path.GetFileNameWithoutExtension(descr.GetFileName()) & ImageFileExt
                    baseSession.ExportCurrentRasterImage(exportName, rasterInstructions)
                    Console.WriteLine(exportName & " was successfully exported in " & ImageFileExt & " format.")

                End If
            End If ' export part

            If Not currentModel Is Nothing Then
                ' The saved model is dropped from session memory here. The export pass retrieves
                ' it again from disk.
                currentModel.EraseWithDependencies()
            End If

        Catch ex As Exception
            Console.WriteLine("Info: Rethrow after error in updatePart")
            If Not currentModel Is Nothing Then
                currentModel.EraseWithDependencies()
            End If
            Throw

        End Try

        Return ""

    End Function

    ''' <summary>
    ''' Doubles are formatted in the current culture. Types other than these four give Nothing.
    ''' </summary>
    Public Function getValueFromParam(ByVal paramValue As pfcls.IpfcParamValue) As String
        ' Helper function to extract the values of the parameters based on the object type
        Dim value As String

        With paramValue

            Select Case .discr
                Case EpfcParamValueType.EpfcPARAM_BOOLEAN
                    value = .BoolValue.ToString
                Case EpfcParamValueType.EpfcPARAM_DOUBLE
                    value = .DoubleValue.ToString
                Case EpfcParamValueType.EpfcPARAM_INTEGER
                    value = .IntValue.ToString
                Case EpfcParamValueType.EpfcPARAM_STRING
                    value = .StringValue
                Case Else
                    value = Nothing
            End Select

            Return value

        End With

    End Function

    ''' <summary>
    ''' The type must be one of getTypeFromParam's strings, otherwise Nothing is returned. CBool,
    ''' CDbl and CInt throw on text they can't convert.
    ''' </summary>
    Public Function createParamValue(ByVal s As String, ByVal type As String) As pfcls.IpfcParamValue

        ' Helper function to create the paramValue object
        Select Case type
            Case "Boolean"
                Return (New CMpfcModelItem).CreateBoolParamValue(CBool(s))
            Case "Real"
                Return (New CMpfcModelItem).CreateDoubleParamValue(CDbl(s))
            Case "Integer"
                Return (New CMpfcModelItem).CreateIntParamValue(CInt(s))
            Case "String"
                Return (New CMpfcModelItem).CreateStringParamValue(s)
            Case Else
                Return Nothing
        End Select

    End Function

    Public Function getTypeFromParam(paramValue As pfcls.IpfcParamValue) As String
        ' Helper function to get type of the param from the paramValue object
        With paramValue
            Select Case .discr
                Case EpfcParamValueType.EpfcPARAM_BOOLEAN
                    Return "Boolean"
                Case EpfcParamValueType.EpfcPARAM_DOUBLE
                    Return "Real"
                Case EpfcParamValueType.EpfcPARAM_INTEGER
                    Return "Integer"
                Case EpfcParamValueType.EpfcPARAM_STRING
                    Return "String"
                Case Else
                    Return Nothing
            End Select
        End With

    End Function

    ''' <summary>
    ''' Returns True when writing the current value back raises any exception. On success the
    ''' parameter keeps its value.
    ''' </summary>
    Public Function paramIsLocked(ByVal param As pfcls.IpfcParameter, ByVal justParsing As Boolean) As Boolean
        'Writes the current value back; a locked parameter raises an exception
        Dim oldValue As pfcls.IpfcParamValue

        Try
            If param.Units Is Nothing Then
                oldValue = param.Value
            Else
                oldValue = param.GetScaledValue()
            End If
            If param.Units Is Nothing Then
                param.Value = oldValue
            Else
                param.SetScaledValue(oldValue, param.Units)
            End If

        Catch ex As Exception
            Dim msg As String
            If justParsing Then
                If ex.Message = "pfcExceptions::XToolkitCantAccess" Then
                    msg = "Info: Locked Parameter " & param.Name & " cannot be changed and not available for tagging."
                Else
                    msg = "Info: Parameter " & param.Name & _
                        " cannot be changed and not available for tagging. Creo Error: " & ex.Message
                End If
                Console.WriteLine(msg)
            Else
                If ex.Message = "pfcExceptions::XToolkitCantAccess" Then
                    msg = "Error: Locked Parameter " & param.Name & " cannot be changed."
                Else
                    msg = "Error: Parameter " & param.Name & _
                        " cannot be changed. Creo Error: " & ex.Message
                End If
                Console.WriteLine(msg)
                standardExceptionMessage(True, ex)
            End If
            Return True

        End Try

        Return False

    End Function

    ''' <summary>
    ''' Returns True for a relation-driven parameter, and also when the driver type cannot be read.
    ''' </summary>
    Public Function paramIsRelation(ByVal param As pfcls.IpfcParameter, ByVal justParsing As Boolean) As Boolean

        Try
            If (param.GetDriverType = pfcls.EpfcParameterDriverType.EpfcPARAMDRIVER_RELATION) Then
                Dim msg As String
                If justParsing Then
                    msg = "Info: Relation Parameter " & param.Name & " cannot be changed and not available for tagging."
                    Console.WriteLine(msg)
                Else
                    msg = "Error: Relation Parameter " & param.Name & " cannot be changed."
                    Console.WriteLine(msg)
                End If
                Return True
            End If
        Catch ex As Exception
            Dim msg As String
            If justParsing Then
                msg = "Info: Parameter " & param.Name & _
                    " cannot be changed and not available for tagging. Creo Error: " & ex.Message
                Console.WriteLine(msg)
            Else
                msg = "Error: Parameter " &
                param.Name & " cannot be changed. Creo Error: " &
                ex.Message
                Console.WriteLine(msg)
                standardExceptionMessage(False, ex)
            End If
            Return True

        End Try

        Return False

    End Function

    Public Function paramCannotBeChanged(ByVal param As pfcls.IpfcParameter, ByVal justParsing As Boolean) As Boolean

        ' Returns a boolean to tell us if a parameter can be changed (No) or not (Yes)

        ' Check if the parameter is relation driven or not (Includes is_mastermodel)
        ' If it is a relation written at run time, it cannot be changed.
        ' If it is an initial relation script that cannot be changed.
        If paramIsRelation(param, justParsing) Then
            Return True
        End If

        'Check if the parameter is locked or not
        'Even if the relation check failed and the param is locked then cannot change it.
        If paramIsLocked(param, justParsing) Then
            Return True
        End If

        ' Parameter can be changed
        Return False

    End Function

    ''' <summary>
    ''' showMsg controls only the first line. The stack trace is always printed.
    ''' </summary>
    Public Sub standardExceptionMessage(ByVal showMsg As Boolean, ByVal ex As Exception)

        If showMsg Then
            Console.WriteLine("A " & ex.Message & " exception was thrown.")
        End If
        Console.WriteLine("The call stack at the time of the exception was:")
        Console.WriteLine(ex.StackTrace)

    End Sub

    Public Function getEnvVar(ByRef name As String) As String
        ' Helper function to get value of an environment variable.
        Dim envVarValue As String = ""
        Try
            ' This returns Nothing when the variable is unset, so callers test with IsNullOrEmpty.
            envVarValue = System.Environment.GetEnvironmentVariable(name)
        Catch
            envVarValue = ""
            Console.WriteLine("GetEnvironmentVariable() threw an exception on " & name)
        End Try
        Return envVarValue
    End Function

End Module
