' Stand-in for the CAD program's managed API (not the real one): geometry values, colours,
' and the small namespaces the check modules import. The CAD program is a host and is not
' rebuilt; only the members that the modules call are offered.

Namespace Autodesk.AutoCAD.Geometry

    ''' <summary>A point in world (or object) coordinates.</summary>
    Public Structure Point3d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub

        Public Function DistanceTo(point As Point3d) As Double
            Return (point - Me).Length
        End Function

        ''' <summary>Coordinates of the point in the plane (the stand-in's planes are the XY plane).</summary>
        Public Function Convert2d(plane As Plane) As Point2d
            Return New Point2d(X, Y)
        End Function

        Public Shared Operator -(a As Point3d, b As Point3d) As Vector3d
            Return New Vector3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator

        Public Shared Operator +(a As Point3d, v As Vector3d) As Point3d
            Return New Point3d(a.X + v.X, a.Y + v.Y, a.Z + v.Z)
        End Operator

        Public Shared Operator =(a As Point3d, b As Point3d) As Boolean
            Return a.DistanceTo(b) <= 0.0000000001
        End Operator

        Public Shared Operator <>(a As Point3d, b As Point3d) As Boolean
            Return Not a = b
        End Operator

        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "({0},{1},{2})", X, Y, Z)
        End Function
    End Structure

    ''' <summary>A direction or displacement.</summary>
    Public Structure Vector3d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub

        Friend ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(X * X + Y * Y + Z * Z)
            End Get
        End Property

        Friend Function Cross(v As Vector3d) As Vector3d
            Return New Vector3d(Y * v.Z - Z * v.Y, Z * v.X - X * v.Z, X * v.Y - Y * v.X)
        End Function

        Friend Function Unit() As Vector3d
            Dim l = Length
            Return If(l = 0, Me, Me / l)
        End Function

        Public Shared Operator /(v As Vector3d, d As Double) As Vector3d
            Return New Vector3d(v.X / d, v.Y / d, v.Z / d)
        End Operator

        Public Shared Operator *(v As Vector3d, d As Double) As Vector3d
            Return New Vector3d(v.X * d, v.Y * d, v.Z * d)
        End Operator

        Public Shared Operator +(a As Vector3d, b As Vector3d) As Vector3d
            Return New Vector3d(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator

        Public Shared Operator =(a As Vector3d, b As Vector3d) As Boolean
            Return New Vector3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z).Length <= 0.0000000001
        End Operator

        Public Shared Operator <>(a As Vector3d, b As Vector3d) As Boolean
            Return Not a = b
        End Operator
    End Structure

    ''' <summary>A point in a plane.</summary>
    Public Structure Point2d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double

        Public Sub New(x As Double, y As Double)
            Me.X = x : Me.Y = y
        End Sub
    End Structure

    ''' <summary>A 2D offset (linetype shape offsets).</summary>
    Public Structure Vector2d
        Friend ReadOnly X As Double, Y As Double

        Friend Sub New(x As Double, y As Double)
            Me.X = x : Me.Y = y
        End Sub

        Public Shared Operator =(a As Vector2d, b As Vector2d) As Boolean
            Return Math.Abs(a.X - b.X) <= 0.0000000001 AndAlso Math.Abs(a.Y - b.Y) <= 0.0000000001
        End Operator

        Public Shared Operator <>(a As Vector2d, b As Vector2d) As Boolean
            Return Not a = b
        End Operator
    End Structure

    ''' <summary>A plane; the default one is the world XY plane.</summary>
    Public Class Plane
    End Class

    ''' <summary>Scale factors of a block reference.</summary>
    Public Structure Scale3d
        Friend ReadOnly X As Double, Y As Double, Z As Double

        Friend Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub

        Public Shared Operator =(a As Scale3d, b As Scale3d) As Boolean
            Return Math.Abs(a.X - b.X) <= 0.0000000001 AndAlso Math.Abs(a.Y - b.Y) <= 0.0000000001 AndAlso Math.Abs(a.Z - b.Z) <= 0.0000000001
        End Operator

        Public Shared Operator <>(a As Scale3d, b As Scale3d) As Boolean
            Return Not a = b
        End Operator
    End Structure

End Namespace

Namespace Autodesk.AutoCAD.Colors

    ''' <summary>How a colour is given (values as in the CAD program).</summary>
    Public Enum ColorMethod
        ByLayer = 192
        ByBlock = 193
        ByColor = 194
        ByAci = 195
    End Enum

    ''' <summary>An entity or layer colour: ByLayer, ByBlock, an index (ACI) or a true colour.</summary>
    Public Class Color
        Public ReadOnly Property ColorMethod As ColorMethod
        Friend ReadOnly Index As Integer
        Friend ReadOnly Rgb As Integer

        Friend Sub New(method As ColorMethod, index As Integer, rgb As Integer)
            ColorMethod = method : Me.Index = index : Me.Rgb = rgb
        End Sub

        ''' <summary>The colour of DXF groups 62 (index; 0 ByBlock, 256 ByLayer, negative = layer off) and 420 (true colour).</summary>
        Friend Shared Function FromDxf(aci As String, trueColor As String) As Color
            If trueColor IsNot Nothing Then Return New Color(ColorMethod.ByColor, 0, CInt(Val(trueColor)) And &HFFFFFF)
            If aci Is Nothing Then Return New Color(ColorMethod.ByLayer, 256, 0)
            Dim i = Math.Abs(CInt(Val(aci)))
            If i = 0 Then Return New Color(ColorMethod.ByBlock, 0, 0)
            If i >= 256 Then Return New Color(ColorMethod.ByLayer, 256, 0)
            Return New Color(ColorMethod.ByAci, i, 0)
        End Function

        Public Shared Operator =(a As Color, b As Color) As Boolean
            If a Is Nothing OrElse b Is Nothing Then Return a Is b
            Return a.ColorMethod = b.ColorMethod AndAlso a.Index = b.Index AndAlso a.Rgb = b.Rgb
        End Operator

        Public Shared Operator <>(a As Color, b As Color) As Boolean
            Return Not a = b
        End Operator

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is Color AndAlso Me = DirectCast(obj, Color)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return ColorMethod Xor Index Xor Rgb
        End Function
    End Class

    ''' <summary>Transparency; the default value (New Transparency) is ByLayer.</summary>
    Public Structure Transparency
        Friend ReadOnly Method As Integer    ' 0 ByLayer, 1 ByBlock, 2 ByAlpha
        Friend ReadOnly Alpha As Integer

        Friend Sub New(method As Integer, alpha As Integer)
            Me.Method = method : Me.Alpha = alpha
        End Sub

        ''' <summary>Reads the DXF value (group 440, or 1071 of AcCmTransparency): 0x01000000 ByBlock, 0x020000nn alpha nn.</summary>
        Friend Shared Function FromDxf(value As String) As Transparency
            If value Is Nothing Then Return New Transparency
            Dim v = CLng(Val(value))
            If (v And &H2000000L) <> 0 Then Return New Transparency(2, CInt(v And &HFF))
            If (v And &H1000000L) <> 0 Then Return New Transparency(1, 0)
            Return New Transparency
        End Function

        Public Shared Operator =(a As Transparency, b As Transparency) As Boolean
            Return a.Method = b.Method AndAlso (a.Method <> 2 OrElse a.Alpha = b.Alpha)
        End Operator

        Public Shared Operator <>(a As Transparency, b As Transparency) As Boolean
            Return Not a = b
        End Operator
    End Structure

End Namespace

Namespace Autodesk.AutoCAD.GraphicsInterface

    ''' <summary>The font of a text style (type face from the style's ACAD xdata, with its flags).</summary>
    Public Structure FontDescriptor
        Friend ReadOnly TypeFace As String
        Friend ReadOnly Flags As Long

        Friend Sub New(typeFace As String, flags As Long)
            Me.TypeFace = If(typeFace, "") : Me.Flags = flags
        End Sub

        Public Shared Operator =(a As FontDescriptor, b As FontDescriptor) As Boolean
            Return String.Equals(If(a.TypeFace, ""), If(b.TypeFace, ""), StringComparison.OrdinalIgnoreCase) AndAlso a.Flags = b.Flags
        End Operator

        Public Shared Operator <>(a As FontDescriptor, b As FontDescriptor) As Boolean
            Return Not a = b
        End Operator
    End Structure

End Namespace

Namespace Autodesk.AutoCAD.Runtime

    ''' <summary>Runtime class of a database object; DxfName is its DXF type name.</summary>
    Public Class RXClass
        Public ReadOnly Property DxfName As String

        Friend Sub New(dxfName As String)
            Me.DxfName = dxfName
        End Sub
    End Class

End Namespace

Namespace Autodesk.AutoCAD.Internal
    ''' <summary>Internal utilities of the CAD program.</summary>
    Public NotInheritable Class Utils
        Private Sub New()
        End Sub

        ''' <summary>Wildcard match as the CAD program's wcmatch (* ? # @ . [..] [~..], comma alternatives, leading ~, ` escape).</summary>
        Public Shared Function WcMatchEx(value As String, pattern As String, ignoreCase As Boolean) As Boolean
            Return DatabaseServices.SelectionFilterEval.WcMatch(value, pattern, ignoreCase)
        End Function
    End Class
End Namespace

Namespace Autodesk.AutoCAD.BoundaryRepresentation
    ''' <summary>Placeholder: the modules import this namespace but use nothing from it.</summary>
    Public NotInheritable Class Brep
        Private Sub New()
        End Sub
    End Class
End Namespace

Namespace Autodesk.AutoCAD.Windows

    ''' <summary>The CAD program's main window: a fixed place and size (the stand-in has no screen).</summary>
    Public Class Window
        Public ReadOnly Property DeviceIndependentLocation As New DevicePoint(0, 0)
        Public ReadOnly Property DeviceIndependentSize As New DeviceSize(1024, 768)

        Friend Sub New()
        End Sub

        Public Structure DevicePoint
            Public ReadOnly Property X As Double
            Public ReadOnly Property Y As Double
            Friend Sub New(x As Double, y As Double)
                Me.X = x : Me.Y = y
            End Sub
        End Structure

        Public Structure DeviceSize
            Public ReadOnly Property Width As Double
            Public ReadOnly Property Height As Double
            Friend Sub New(width As Double, height As Double)
                Me.Width = width : Me.Height = height
            End Sub
        End Structure
    End Class

    ''' <summary>The main window's place and size in screen pixels (the stand-in's screen is scaled 100 %).</summary>
    Public Module WindowExtension
        <System.Runtime.CompilerServices.Extension>
        Public Function GetLocation(window As Window) As System.Drawing.Point
            Return New System.Drawing.Point(CInt(window.DeviceIndependentLocation.X), CInt(window.DeviceIndependentLocation.Y))
        End Function

        <System.Runtime.CompilerServices.Extension>
        Public Function GetSize(window As Window) As System.Drawing.Size
            Return New System.Drawing.Size(CInt(window.DeviceIndependentSize.Width), CInt(window.DeviceIndependentSize.Height))
        End Function
    End Module

End Namespace
