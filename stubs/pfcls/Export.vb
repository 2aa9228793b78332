' Stand-in for the Creo Parametric VB API (pfcls): export instructions. It is no geometry kernel and
' no renderer: a 3D export is a plain text listing the model's parameters, an image is blank.
Imports System.Drawing
Imports System.Drawing.Imaging

Public Interface IpfcGeometryFlags
    Property AsWireframe As Boolean
    Property AsSolids As Boolean
    Property AsSurfaces As Boolean
    Property AsQuilts As Boolean
End Interface

Public Class CCpfcGeometryFlags
    Public Function Create() As IpfcGeometryFlags
        Return New GeometryFlags()
    End Function
End Class

Friend Class GeometryFlags
    Implements IpfcGeometryFlags
    Public Property AsWireframe As Boolean Implements IpfcGeometryFlags.AsWireframe
    Public Property AsSolids As Boolean Implements IpfcGeometryFlags.AsSolids
    Public Property AsSurfaces As Boolean Implements IpfcGeometryFlags.AsSurfaces
    Public Property AsQuilts As Boolean Implements IpfcGeometryFlags.AsQuilts
End Class

Public Interface IpfcExport3DInstructions
End Interface

Public Interface IpfcIGES3DNewExportInstructions
    Inherits IpfcExport3DInstructions
End Interface

Public Interface IpfcACIS3DExportInstructions
    Inherits IpfcExport3DInstructions
End Interface

Public Interface IpfcSTEP3DExportInstructions
    Inherits IpfcExport3DInstructions
End Interface

Public Interface IpfcParaSolid3DExportInstructions
    Inherits IpfcExport3DInstructions
End Interface

Public Class CCpfcIGES3DNewExportInstructions
    Public Function Create(configuration As Integer, flags As IpfcGeometryFlags) As IpfcIGES3DNewExportInstructions
        Return New Export3DInstructions("IGES", ".igs", configuration, flags)
    End Function
End Class

Public Class CCpfcACIS3DExportInstructions
    Public Function Create(configuration As Integer, flags As IpfcGeometryFlags) As IpfcACIS3DExportInstructions
        Return New Export3DInstructions("ACIS", ".sat", configuration, flags)
    End Function
End Class

Public Class CCpfcSTEP3DExportInstructions
    Public Function Create(configuration As Integer, flags As IpfcGeometryFlags) As IpfcSTEP3DExportInstructions
        Return New Export3DInstructions("STEP", ".stp", configuration, flags)
    End Function
End Class

Public Class CCpfcParaSolid3DExportInstructions
    Public Function Create(configuration As Integer, flags As IpfcGeometryFlags) As IpfcParaSolid3DExportInstructions
        Return New Export3DInstructions("Parasolid", ".x_t", configuration, flags)
    End Function
End Class

''' <summary>Any of the four 3D formats: the factory that made it sets which.</summary>
Friend Class Export3DInstructions
    Implements IpfcIGES3DNewExportInstructions, IpfcACIS3DExportInstructions, IpfcSTEP3DExportInstructions, IpfcParaSolid3DExportInstructions

    Friend ReadOnly Format As String
    Friend ReadOnly Extension As String
    Friend ReadOnly Configuration As Integer
    Friend ReadOnly Flags As IpfcGeometryFlags

    Public Sub New(format As String, extension As String, configuration As Integer, flags As IpfcGeometryFlags)
        Me.Format = format
        Me.Extension = extension
        Me.Configuration = configuration
        Me.Flags = flags
    End Sub
End Class

''' <summary>
''' Only the 100 dpi value is defined here, while Creo's EpfcDotsPerInch also offers higher
''' resolutions.
''' </summary>
Public Enum EpfcDotsPerInch
    EpfcRASTERDPI_100 = 100
End Enum

''' <summary>
''' Only the 24-bit depth is defined here, while Creo's EpfcRasterDepth also has an 8-bit value.
''' </summary>
Public Enum EpfcRasterDepth
    EpfcRASTER_DEPTH_24 = 24
End Enum

Public Interface IpfcRasterImageExportInstructions
    Property DotsPerInch As EpfcDotsPerInch
    Property ImageDepth As EpfcRasterDepth
End Interface

Public Interface IpfcBitmapImageExportInstructions
    Inherits IpfcRasterImageExportInstructions
End Interface

Public Interface IpfcTIFFImageExportInstructions
    Inherits IpfcRasterImageExportInstructions
End Interface

Public Interface IpfcJPEGImageExportInstructions
    Inherits IpfcRasterImageExportInstructions
End Interface

Public Interface IpfcEPSImageExportInstructions
    Inherits IpfcRasterImageExportInstructions
End Interface

Public Class CCpfcBitmapImageExportInstructions
    Public Function Create(height As Double, width As Double) As IpfcBitmapImageExportInstructions
        Return New RasterImageExportInstructions(ImageFormat.Bmp, height, width)
    End Function
End Class

Public Class CCpfcTIFFImageExportInstructions
    Public Function Create(height As Double, width As Double) As IpfcTIFFImageExportInstructions
        Return New RasterImageExportInstructions(ImageFormat.Tiff, height, width)
    End Function
End Class

Public Class CCpfcJPEGImageExportInstructions
    Public Function Create(height As Double, width As Double) As IpfcJPEGImageExportInstructions
        Return New RasterImageExportInstructions(ImageFormat.Jpeg, height, width)
    End Function
End Class

''' <summary>An EPS image is PostScript, which the image library does not write: the blank page is written as text.</summary>
Public Class CCpfcEPSImageExportInstructions
    Public Function Create(height As Double, width As Double) As IpfcEPSImageExportInstructions
        Return New RasterImageExportInstructions(Nothing, height, width)
    End Function
End Class

''' <summary>Any of the four image kinds, height and width in inches.</summary>
Friend Class RasterImageExportInstructions
    Implements IpfcBitmapImageExportInstructions, IpfcTIFFImageExportInstructions, IpfcJPEGImageExportInstructions, IpfcEPSImageExportInstructions

    Private ReadOnly format As ImageFormat
    Private ReadOnly height As Double
    Private ReadOnly width As Double
    Public Property DotsPerInch As EpfcDotsPerInch = EpfcDotsPerInch.EpfcRASTERDPI_100 Implements IpfcRasterImageExportInstructions.DotsPerInch
    Public Property ImageDepth As EpfcRasterDepth = EpfcRasterDepth.EpfcRASTER_DEPTH_24 Implements IpfcRasterImageExportInstructions.ImageDepth

    Public Sub New(format As ImageFormat, height As Double, width As Double)
        Me.format = format
        Me.height = height
        Me.width = width
    End Sub

    Friend Sub Write(file As String)
        If format Is Nothing Then
            IO.File.WriteAllText(file, "%!PS-Adobe-3.0 EPSF-3.0" & vbLf & "%%BoundingBox: 0 0 " & CInt(width * 72) & " " & CInt(height * 72) & vbLf & "%%EOF" & vbLf)
            Return
        End If
        ' ImageDepth is never read: the bitmap is always 24 bits per pixel, whereas Creo writes
        ' the depth the instructions set.
        Using image As New Bitmap(CInt(width * DotsPerInch), CInt(height * DotsPerInch), PixelFormat.Format24bppRgb), canvas As Graphics = Graphics.FromImage(image)
            canvas.Clear(Color.White)
            image.SetResolution(DotsPerInch, DotsPerInch)
            image.Save(file, format)
        End Using
    End Sub
End Class
