' Stand-in for the Creo Parametric VB API (pfcls): models. It is not a CAD system and computes no
' geometry. A model is a plain XML file under the model's file name:
'   <Model>
'     <Parameter name="LENGTH" type="Real" units="mm">100</Parameter>   (type Boolean, Real, Integer or String;
'                                                optional locked="true", driver="relation", min="10")
'     <MassProperty name="GravityCenter">50 10 1</MassProperty>       (names of IpfcMassProperty; one left out reads as zeros)
'   </Model>
Imports System.IO
Imports System.Xml

Public Enum EpfcModelType
    EpfcMDL_ASSEMBLY
    EpfcMDL_PART
End Enum

Public Interface IpfcModelDescriptor
    Property Path As String
    ReadOnly Property Type As EpfcModelType
    Function GetFileName() As String
End Interface

Public Class CCpfcModelDescriptor
    Public Function CreateFromFileName(name As String) As IpfcModelDescriptor
        Return New ModelDescriptor With {.FileName = name, .Path = ""}
    End Function
End Class

Friend Class ModelDescriptor
    Implements IpfcModelDescriptor

    Friend FileName As String
    Public Property Path As String Implements IpfcModelDescriptor.Path

    Public ReadOnly Property Type As EpfcModelType Implements IpfcModelDescriptor.Type
        Get
            Return If(IO.Path.GetExtension(FileName).ToLower() = ".asm", EpfcModelType.EpfcMDL_ASSEMBLY, EpfcModelType.EpfcMDL_PART)
        End Get
    End Property

    Public Function GetFileName() As String Implements IpfcModelDescriptor.GetFileName
        Return FileName
    End Function
End Class

Public Interface IpfcRetrieveModelOptions
    Property AskUserAboutReps As Boolean
End Interface

Public Class CCpfcRetrieveModelOptions
    Public Function Create() As IpfcRetrieveModelOptions
        Return New RetrieveModelOptions()
    End Function
End Class

Friend Class RetrieveModelOptions
    Implements IpfcRetrieveModelOptions
    Public Property AskUserAboutReps As Boolean Implements IpfcRetrieveModelOptions.AskUserAboutReps
End Class

Public Interface IpfcModel
    Sub Display()
    Sub EraseWithDependencies()
    Function CheckIsSaveAllowed(showUi As Boolean) As Boolean
    Sub Save()
    Sub Export(fileName As String, instructions As IpfcExport3DInstructions)
End Interface

Public Interface IpfcSolid
    Inherits IpfcModel
    Function GetMassProperty(coordSysName As Object) As IpfcMassProperty
    Sub Regenerate(instructions As Object)
End Interface

Public Interface IpfcParameterOwner
    Function ListParams() As IpfcParameters
    Function GetParam(name As String) As IpfcParameter
End Interface

Public Interface IpfcParameters
    Inherits IEnumerable(Of IpfcParameter)
    ReadOnly Property Count As Integer
End Interface

Public Class CpfcParameters
    Inherits List(Of IpfcParameter)
    Implements IpfcParameters

    Public Shadows ReadOnly Property Count As Integer Implements IpfcParameters.Count
        Get
            Return MyBase.Count
        End Get
    End Property
End Class

Friend Class Model
    Implements IpfcSolid, IpfcParameterOwner

    Private ReadOnly session As BaseSession
    Private ReadOnly name As String
    Private ReadOnly file As String
    Private ReadOnly document As New XmlDocument With {.PreserveWhitespace = True}
    Private ReadOnly params As New CpfcParameters()

    Public Sub New(session As BaseSession, name As String, file As String)
        Me.session = session
        Me.name = name
        Me.file = file
        document.Load(file)
        For Each element As XmlElement In document.SelectNodes("/Model/Parameter")
            params.Add(New Parameter(element))
        Next
    End Sub

    ''' <summary>
    ''' This only marks the model as the session's current one and shows nothing, unlike Creo, which
    ''' displays the model in a window.
    ''' </summary>
    Public Sub Display() Implements IpfcModel.Display
        session.CurrentModel = Me
    End Sub

    Public Sub EraseWithDependencies() Implements IpfcModel.EraseWithDependencies
        session.Models.Remove(file)
        If session.CurrentModel Is Me Then session.CurrentModel = Nothing
    End Sub

    Public Function CheckIsSaveAllowed(showUi As Boolean) As Boolean Implements IpfcModel.CheckIsSaveAllowed
        Return True
    End Function

    ''' <summary>Writes the parameter values back into the file the model was read from.</summary>
    Public Sub Save() Implements IpfcModel.Save
        For Each param As Parameter In params
            param.Element.InnerText = param.Text
        Next
        document.Save(file)
    End Sub

    ''' <summary>Writes a text naming the model, the format, the options and each parameter's value: no geometry kernel stands behind it.</summary>
    Public Sub Export(fileName As String, instructions As IpfcExport3DInstructions) Implements IpfcModel.Export
        Dim export As Export3DInstructions = DirectCast(instructions, Export3DInstructions)
        Dim flags As IpfcGeometryFlags = export.Flags
        Using writer As New StreamWriter(Path.Combine(session.Folder, fileName & export.Extension))
            writer.WriteLine("model " & name)
            writer.WriteLine("format " & export.Format)
            writer.WriteLine("assembly configuration " & export.Configuration)
            writer.WriteLine("wireframe " & flags.AsWireframe & ", solids " & flags.AsSolids & ", surfaces " & flags.AsSurfaces & ", quilts " & flags.AsQuilts)
            For Each param As Parameter In params
                writer.WriteLine(param.Name & " = " & param.Text)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' coordSysName is ignored and every property comes from the file, whereas Creo computes them
    ''' relative to the named coordinate system.
    ''' </summary>
    Public Function GetMassProperty(coordSysName As Object) As IpfcMassProperty Implements IpfcSolid.GetMassProperty
        Dim center As New CpfcPoint3D()
        center.AddRange(Numbers("GravityCenter", 3))
        Return New MassProperty With {
            .Volume = Numbers("Volume", 1)(0), .SurfaceArea = Numbers("SurfaceArea", 1)(0),
            .Density = Numbers("Density", 1)(0), .Mass = Numbers("Mass", 1)(0), .GravityCenter = center,
            .CoordSysInertiaTensor = Tensor("CoordSysInertiaTensor"), .CenterGravityInertiaTensor = Tensor("CenterGravityInertiaTensor"),
            .PrincipalMoments = Numbers("PrincipalMoments", 3)}
    End Function

    Private Function Numbers(propertyName As String, count As Integer) As Double()
        Dim values(count - 1) As Double
        Dim element As XmlNode = document.SelectSingleNode("/Model/MassProperty[@name='" & propertyName & "']")
        If element IsNot Nothing Then
            Dim fields() As String = element.InnerText.Split(DirectCast(Nothing, Char()), StringSplitOptions.RemoveEmptyEntries)
            For i As Integer = 0 To count - 1
                values(i) = XmlConvert.ToDouble(fields(i))
            Next
        End If
        Return values
    End Function

    ''' <summary>A 3 by 3 tensor from its 9 numbers, row by row.</summary>
    Private Function Tensor(propertyName As String) As Double(,)
        Dim values() As Double = Numbers(propertyName, 9)
        Dim result(2, 2) As Double
        For i As Integer = 0 To 8
            result(i \ 3, i Mod 3) = values(i)
        Next
        Return result
    End Function

    ''' <summary>Computes nothing; fails, as a feature that can't be rebuilt does, while a number is below its parameter's min.</summary>
    Public Sub Regenerate(instructions As Object) Implements IpfcSolid.Regenerate
        For Each param As Parameter In params
            If param.Element.HasAttribute("min") AndAlso XmlConvert.ToDouble(param.Text) < XmlConvert.ToDouble(param.Element.GetAttribute("min")) Then
                Throw New Exception("pfcExceptions::XToolkitRegenerateAgain")
            End If
        Next
    End Sub

    Public Function ListParams() As IpfcParameters Implements IpfcParameterOwner.ListParams
        Return params
    End Function

    Public Function GetParam(paramName As String) As IpfcParameter Implements IpfcParameterOwner.GetParam
        Return params.Find(Function(param) param.Name = paramName)
    End Function
End Class

Public Class CpfcPoint3D
    Inherits List(Of Double)
End Class

Public Interface IpfcMassProperty
    ReadOnly Property Volume As Double
    ReadOnly Property SurfaceArea As Double
    ReadOnly Property Density As Double
    ReadOnly Property Mass As Double
    ReadOnly Property GravityCenter As CpfcPoint3D
    ReadOnly Property CoordSysInertiaTensor As Double(,)
    ReadOnly Property CenterGravityInertiaTensor As Double(,)
    ReadOnly Property PrincipalMoments As Double()
End Interface

Friend Class MassProperty
    Implements IpfcMassProperty
    Public Property Volume As Double Implements IpfcMassProperty.Volume
    Public Property SurfaceArea As Double Implements IpfcMassProperty.SurfaceArea
    Public Property Density As Double Implements IpfcMassProperty.Density
    Public Property Mass As Double Implements IpfcMassProperty.Mass
    Public Property GravityCenter As CpfcPoint3D Implements IpfcMassProperty.GravityCenter
    Public Property CoordSysInertiaTensor As Double(,) Implements IpfcMassProperty.CoordSysInertiaTensor
    Public Property CenterGravityInertiaTensor As Double(,) Implements IpfcMassProperty.CenterGravityInertiaTensor
    Public Property PrincipalMoments As Double() Implements IpfcMassProperty.PrincipalMoments
End Class

Public Interface IpfcUnit
End Interface

Friend Class Unit
    Implements IpfcUnit
End Class

Public Enum EpfcParameterDriverType
    EpfcPARAMDRIVER_PARAM
    EpfcPARAMDRIVER_RELATION
End Enum

Public Interface IpfcParameter
    ReadOnly Property Name As String
    ReadOnly Property Units As IpfcUnit
    Property Value As IpfcParamValue
    Function GetScaledValue() As IpfcParamValue
    Sub SetScaledValue(value As IpfcParamValue, units As IpfcUnit)
    Function GetDriverType() As EpfcParameterDriverType
End Interface

''' <summary>A Parameter element of the model file. The file keeps each value in the parameter's own unit, so its scaled value is its value.</summary>
Friend Class Parameter
    Implements IpfcParameter

    Friend ReadOnly Element As XmlElement
    Private current As IpfcParamValue

    Public Sub New(element As XmlElement)
        Me.Element = element
        current = ParamValue.Parse(element.GetAttribute("type"), element.InnerText)
        If element.HasAttribute("units") Then Units = New Unit()
    End Sub

    Public ReadOnly Property Name As String Implements IpfcParameter.Name
        Get
            Return Element.GetAttribute("name")
        End Get
    End Property

    Public ReadOnly Property Units As IpfcUnit Implements IpfcParameter.Units

    Public Property Value As IpfcParamValue Implements IpfcParameter.Value
        Get
            Return current
        End Get
        Set(newValue As IpfcParamValue)
            If Element.GetAttribute("locked") = "true" Then Throw New Exception("pfcExceptions::XToolkitCantAccess")
            current = newValue
        End Set
    End Property

    ''' <summary>The value as the model file writes it.</summary>
    Friend ReadOnly Property Text As String
        Get
            Return DirectCast(current, ParamValue).ToText()
        End Get
    End Property

    Public Function GetScaledValue() As IpfcParamValue Implements IpfcParameter.GetScaledValue
        Return Value
    End Function

    ''' <summary>
    ''' newUnits is ignored and the value is stored as given, whereas Creo reads the new value in
    ''' the units passed.
    ''' </summary>
    Public Sub SetScaledValue(newValue As IpfcParamValue, newUnits As IpfcUnit) Implements IpfcParameter.SetScaledValue
        Value = newValue
    End Sub

    Public Function GetDriverType() As EpfcParameterDriverType Implements IpfcParameter.GetDriverType
        Return If(Element.GetAttribute("driver") = "relation", EpfcParameterDriverType.EpfcPARAMDRIVER_RELATION, EpfcParameterDriverType.EpfcPARAMDRIVER_PARAM)
    End Function
End Class

Public Enum EpfcParamValueType
    EpfcPARAM_BOOLEAN
    EpfcPARAM_DOUBLE
    EpfcPARAM_INTEGER
    EpfcPARAM_STRING
End Enum

Public Interface IpfcParamValue
    ReadOnly Property discr As EpfcParamValueType
    ReadOnly Property BoolValue As Boolean
    ReadOnly Property DoubleValue As Double
    ReadOnly Property IntValue As Integer
    ReadOnly Property StringValue As String
End Interface

Friend Class ParamValue
    Implements IpfcParamValue

    Public Property discr As EpfcParamValueType Implements IpfcParamValue.discr
    Public Property BoolValue As Boolean Implements IpfcParamValue.BoolValue
    Public Property DoubleValue As Double Implements IpfcParamValue.DoubleValue
    Public Property IntValue As Integer Implements IpfcParamValue.IntValue
    Public Property StringValue As String Implements IpfcParamValue.StringValue

    ''' <summary>Reads a value of the model file's type (Boolean, Real, Integer or String), numbers with a "." decimal point.</summary>
    Friend Shared Function Parse(type As String, text As String) As IpfcParamValue
        Dim items As New CMpfcModelItem()
        Select Case type
            Case "Boolean"
                Return items.CreateBoolParamValue(XmlConvert.ToBoolean(text))
            Case "Real"
                Return items.CreateDoubleParamValue(XmlConvert.ToDouble(text))
            Case "Integer"
                Return items.CreateIntParamValue(XmlConvert.ToInt32(text))
            Case "String"
                Return items.CreateStringParamValue(text)
        End Select
        Throw New Exception("pfcExceptions::XToolkitBadInputs")
    End Function

    ''' <summary>The value as the model file writes it.</summary>
    Friend Function ToText() As String
        Select Case discr
            Case EpfcParamValueType.EpfcPARAM_BOOLEAN
                Return XmlConvert.ToString(BoolValue)
            Case EpfcParamValueType.EpfcPARAM_DOUBLE
                Return XmlConvert.ToString(DoubleValue)
            Case EpfcParamValueType.EpfcPARAM_INTEGER
                Return XmlConvert.ToString(IntValue)
        End Select
        Return StringValue
    End Function
End Class

Public Class CMpfcModelItem
    Public Function CreateBoolParamValue(value As Boolean) As IpfcParamValue
        Return New ParamValue With {.discr = EpfcParamValueType.EpfcPARAM_BOOLEAN, .BoolValue = value}
    End Function

    Public Function CreateDoubleParamValue(value As Double) As IpfcParamValue
        Return New ParamValue With {.discr = EpfcParamValueType.EpfcPARAM_DOUBLE, .DoubleValue = value}
    End Function

    Public Function CreateIntParamValue(value As Integer) As IpfcParamValue
        Return New ParamValue With {.discr = EpfcParamValueType.EpfcPARAM_INTEGER, .IntValue = value}
    End Function

    Public Function CreateStringParamValue(value As String) As IpfcParamValue
        Return New ParamValue With {.discr = EpfcParamValueType.EpfcPARAM_STRING, .StringValue = value}
    End Function
End Class
