' Stand-in for the CAD program's managed API (not the real one): the entity classes. Each keeps
' the DXF groups it was read from; properties, areas, lengths and extents are computed from them.
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    ''' <summary>A drawing entity. Unknown DXF types stay plain entities that keep their DXF name.</summary>
    Public Class Entity
        Inherits DBObject

        Friend Sub New()
        End Sub

        ''' <summary>A group of the AcDbEntity part or before the first subclass marker (the whole list in files without markers).</summary>
        Friend Function C(code As Integer) As String
            Dim allowed = True
            For Each p In G
                If p.Code = 100 Then allowed = p.Value.Trim = "AcDbEntity"
                If p.Code = 101 Then Exit For
                If allowed AndAlso p.Code = code Then Return p.Value
            Next
            Return Nothing
        End Function

        Friend ReadOnly Property Nrm As Vector3d
            Get
                Return If(HasGroup(210), New Vector3d(GD(210), GD(220), GD(230, 1)), ZAxis)
            End Get
        End Property

        ''' <summary>
        ''' This property, like every property in these entity classes, is read-only here, whereas
        ''' AutoCAD's Entity.Layer, Color, Linetype and most of the other properties shown also have
        ''' setters.
        ''' </summary>
        Public ReadOnly Property Layer As String
            Get
                Return If(C(8), "0")
            End Get
        End Property

        Public ReadOnly Property Color As Color
            Get
                Return Color.FromDxf(C(62), C(420))
            End Get
        End Property

        ''' <summary>"ByLayer" (default), "ByBlock" or the linetype name.</summary>
        Public ReadOnly Property Linetype As String
            Get
                Dim v = C(6)
                If v Is Nothing OrElse v.Equals("BYLAYER", StringComparison.OrdinalIgnoreCase) Then Return "ByLayer"
                If v.Equals("BYBLOCK", StringComparison.OrdinalIgnoreCase) Then Return "ByBlock"
                Return v
            End Get
        End Property

        Public ReadOnly Property LineWeight As LineWeight
            Get
                Return CType(CInt(Num(If(C(370), "-1"))), LineWeight)
            End Get
        End Property

        Public ReadOnly Property Transparency As Transparency
            Get
                Return Transparency.FromDxf(C(440))
            End Get
        End Property

        ''' <summary>Name of the material (group 347 → key in the material dictionary); "ByLayer" by default.</summary>
        Public ReadOnly Property Material As String
            Get
                Dim h = C(347)
                Dim dict = If(h Is Nothing OrElse Db Is Nothing OrElse Db.NamedDict Is Nothing, Nothing, TryCast(Db.NamedDict.Find("ACAD_MATERIAL"), DBDictionary))
                If dict IsNot Nothing Then
                    Dim hv = DxfReader.ParseHandle(h)
                    For Each e In dict.Entries
                        If e.Value.HandleValue = hv Then Return e.Key
                    Next
                End If
                Return "ByLayer"
            End Get
        End Property

        Public ReadOnly Property LinetypeScale As Double
            Get
                Return Num(If(C(48), "1"))
            End Get
        End Property

        Public ReadOnly Property Visible As Boolean
            Get
                Return CInt(Num(If(C(60), "0"))) = 0
            End Get
        End Property

        ''' <summary>Name of the block table record that owns the entity.</summary>
        Public ReadOnly Property BlockName As String
            Get
                Dim r = TryCast(Owner, BlockTableRecord)
                Return If(r Is Nothing, "", r.Name)
            End Get
        End Property

        ''' <summary>World box of the entity; throws when it has none.</summary>
        Public ReadOnly Property GeometricExtents As Extents3d
            Get
                Dim bb As New Bounds
                AddBounds(bb, 0)
                ' The error here is an InvalidOperationException carrying the text
                ' eInvalidExtents, while AutoCAD throws its own Autodesk.AutoCAD.Runtime.Exception
                ' with ErrorStatus.InvalidExtents, so a catch written for the AutoCAD exception
                ' type will not see this one.
                If bb.Empty Then Throw New InvalidOperationException("eInvalidExtents")
                Return bb.ToExtents
            End Get
        End Property

        ''' <summary>Adds the entity's world points to the box (plain entities: their point groups 10-18).</summary>
        Friend Overridable Sub AddBounds(bb As Bounds, depth As Integer)
            If Dxf = "XLINE" OrElse Dxf = "RAY" Then Return
            For k = 0 To G.Count - 1
                Dim c = G(k).Code
                If c >= 10 AndAlso c <= 18 AndAlso k + 1 < G.Count AndAlso G(k + 1).Code = c + 10 Then
                    Dim z = If(k + 2 < G.Count AndAlso G(k + 2).Code = c + 20, Num(G(k + 2).Value), 0)
                    bb.Add(New Point3d(Num(G(k).Value), Num(G(k + 1).Value), z))
                End If
            Next
        End Sub

        Friend ReadOnly Property LayoutName As String
            Get
                Dim r = TryCast(Owner, BlockTableRecord)
                Return If(r Is Nothing, "", r.LayoutName)
            End Get
        End Property
    End Class

    ' ===================== curves =====================

    ''' <summary>A curve. Polylines, lines, circles and arcs are computed exactly from their vertices and bulges.</summary>
    Public Class Curve
        Inherits Entity

        Friend Sub New()
        End Sub

        Friend Overridable Function GetPath() As Path
            Return New Path
        End Function

        Public Overridable ReadOnly Property Closed As Boolean
            Get
                Return GetPath.Closed
            End Get
        End Property

        Public Overridable ReadOnly Property EndParam As Double
            Get
                Return GetPath.SegCount
            End Get
        End Property

        Public Overridable ReadOnly Property Area As Double
            Get
                Return GetPath.Area
            End Get
        End Property

        Public ReadOnly Property StartPoint As Point3d
            Get
                Dim pa = GetPath()
                Return If(pa.V.Count = 0, New Point3d, pa.Wcs(pa.V(0)))
            End Get
        End Property

        Public ReadOnly Property EndPoint As Point3d
            Get
                Dim pa = GetPath()
                Return If(pa.V.Count = 0, New Point3d, pa.Wcs(pa.V(If(pa.Closed, 0, pa.V.Count - 1))))
            End Get
        End Property

        ''' <summary>
        ''' No range check is made on the parameter, so a value before the start or past EndParam
        ''' gives an extrapolated or clamped length from the path, whereas AutoCAD rejects a
        ''' parameter outside the curve's range with an exception.
        ''' </summary>
        Public Overridable Function GetDistanceAtParameter(value As Double) As Double
            Return GetPath.Length(value)
        End Function

        Friend Overrides Sub AddBounds(bb As Bounds, depth As Integer)
            GetPath.AddBounds(bb)
        End Sub
    End Class

    Public Class Line
        Inherits Curve
        Friend Overrides Function GetPath() As Path
            Dim pa As New Path
            pa.Add(GP(10), 0) : pa.Add(GP(11), 0)
            Return pa
        End Function
        Public Overrides ReadOnly Property EndParam As Double
            Get
                Return GP(10).DistanceTo(GP(11))
            End Get
        End Property
        ''' <summary>
        ''' Because the parameter of a line equals the distance from its start, the value is
        ''' returned unchanged; any value is accepted, even one that is negative or larger than the
        ''' line's length.
        ''' </summary>
        Public Overrides Function GetDistanceAtParameter(value As Double) As Double
            Return value
        End Function
    End Class

    Public Class Circle
        Inherits Curve
        Friend Overrides Function GetPath() As Path
            Dim c = GP(10), r = GD(40)
            Dim pa As New Path With {.Closed = True, .N = Nrm}
            pa.Add(New Point3d(c.X + r, c.Y, c.Z), 1) : pa.Add(New Point3d(c.X - r, c.Y, c.Z), 1)
            Return pa
        End Function
        Public Overrides ReadOnly Property EndParam As Double
            Get
                Return 2 * Math.PI
            End Get
        End Property
        Public Overrides Function GetDistanceAtParameter(value As Double) As Double
            Return GD(40) * value
        End Function
    End Class

    Public Class Arc
        Inherits Curve
        Private ReadOnly Property A0 As Double
            Get
                Return GD(50) * Math.PI / 180
            End Get
        End Property
        Private ReadOnly Property Sweep As Double
            Get
                Dim s = GD(51) * Math.PI / 180 - A0
                While s <= 0 : s += 2 * Math.PI : End While
                Return s
            End Get
        End Property
        Friend Overrides Function GetPath() As Path
            Dim c = GP(10), r = GD(40), a1 = A0 + Sweep
            Dim pa As New Path With {.N = Nrm}
            pa.Add(New Point3d(c.X + r * Math.Cos(A0), c.Y + r * Math.Sin(A0), c.Z), Math.Tan(Sweep / 4))
            pa.Add(New Point3d(c.X + r * Math.Cos(a1), c.Y + r * Math.Sin(a1), c.Z), 0)
            Return pa
        End Function
        Public Overrides ReadOnly Property EndParam As Double
            Get
                Return A0 + Sweep
            End Get
        End Property
        Public Overrides Function GetDistanceAtParameter(value As Double) As Double
            Return GD(40) * (value - A0)
        End Function
    End Class

    ''' <summary>LWPOLYLINE: vertices 10/20 with bulges 42, flag 70 (1 closed), elevation 38.</summary>
    Public Class Polyline
        Inherits Curve
        Friend Overrides Function GetPath() As Path
            Dim pa As New Path With {.Closed = (GI(70) And 1) <> 0, .N = Nrm}
            Dim z = GD(38)
            For Each p In G
                Select Case p.Code
                    Case 10 : pa.Add(New Point3d(Num(p.Value), 0, z), 0)
                    Case 20 : If pa.V.Count > 0 Then pa.V(pa.V.Count - 1) = New Point3d(pa.V(pa.V.Count - 1).X, Num(p.Value), z)
                    Case 42 : If pa.V.Count > 0 Then pa.B(pa.B.Count - 1) = Num(p.Value)
                End Select
            Next
            Return pa
        End Function
    End Class

    ''' <summary>POLYLINE (2D): its VERTEX records follow it in the file.</summary>
    Public Class Polyline2d
        Inherits Curve
        Friend ReadOnly Vertices As New List(Of DBObject)
        Friend Overrides Function GetPath() As Path
            ' Here Polyline3d derives from Polyline2d, so the TypeOf test that selects the 3D
            ' branch is needed, and a caller's TypeOf test for Polyline2d also matches 3D
            ' polylines; in AutoCAD, Polyline3d derives directly from Curve.
            Dim is3d = TypeOf Me Is Polyline3d
            Dim pa As New Path With {.Closed = (GI(70) And 1) <> 0, .N = If(is3d, ZAxis, Nrm)}
            For Each v In Vertices
                If (v.GI(70) And 16) = 0 Then pa.Add(New Point3d(v.GD(10), v.GD(20), If(is3d, v.GD(30), GD(30))), If(is3d, 0, v.GD(42)))
            Next
            Return pa
        End Function
    End Class

    ''' <summary>POLYLINE with flag 8 (3D polyline).</summary>
    Public Class Polyline3d
        Inherits Polyline2d
    End Class

    Public Class Ellipse
        Inherits Curve
        Private ReadOnly Property T0 As Double
            Get
                Return GD(41)
            End Get
        End Property
        Private ReadOnly Property Sweep As Double
            Get
                Dim s = GD(42, 2 * Math.PI) - T0
                While s <= 0.0000000001 : s += 2 * Math.PI : End While
                Return s
            End Get
        End Property
        Private Function PointAt(t As Double) As Point3d
            Dim m = GP(11) - New Point3d, minor = Nrm.Cross(m).Unit * (m.Length * GD(40, 1))
            Return GP(10) + m * Math.Cos(t) + minor * Math.Sin(t)
        End Function
        Friend Overrides Function GetPath() As Path
            Dim pa As New Path With {.Closed = Closed}
            ' The ellipse is flattened into 720 chords, so its length, its area when open, and its
            ' path all come from this polygon rather than the exact curve; this gives values
            ' slightly smaller than the ones AutoCAD returns.
            Dim n = 720
            For k = 0 To If(Closed, n - 1, n)
                pa.Add(PointAt(T0 + Sweep * k / n), 0)
            Next
            Return pa
        End Function
        Public Overrides ReadOnly Property Closed As Boolean
            Get
                Return Math.Abs(Sweep - 2 * Math.PI) < 0.000001
            End Get
        End Property
        Public Overrides ReadOnly Property EndParam As Double
            Get
                Return T0 + Sweep
            End Get
        End Property
        Public Overrides ReadOnly Property Area As Double
            Get
                Dim m = GP(11) - New Point3d
                Return If(Closed, Math.PI * m.Length * m.Length * GD(40, 1), GetPath.Area)
            End Get
        End Property
        ''' <summary>
        ''' The length is the sum of 720 chords between T0 and the given parameter, so it is always
        ''' a little shorter than the exact arc length that AutoCAD returns.
        ''' </summary>
        Public Overrides Function GetDistanceAtParameter(value As Double) As Double
            Dim n = 720, len = 0.0, prev = PointAt(T0)
            For k = 1 To n
                Dim cur = PointAt(T0 + (value - T0) * k / n)
                len += prev.DistanceTo(cur) : prev = cur
            Next
            Return len
        End Function
        Friend Overrides Sub AddBounds(bb As Bounds, depth As Integer)
            Dim m = GP(11) - New Point3d, minor = Nrm.Cross(m).Unit * (m.Length * GD(40, 1))
            bb.Add(PointAt(T0)) : bb.Add(PointAt(T0 + Sweep))
            For Each ab In {(m.X, minor.X), (m.Y, minor.Y), (m.Z, minor.Z)}
                Dim t = Math.Atan2(ab.Item2, ab.Item1)
                For Each cand In {t, t + Math.PI}
                    Dim rel = cand - T0
                    rel -= Math.Floor(rel / (2 * Math.PI)) * 2 * Math.PI
                    If rel <= Sweep Then bb.Add(PointAt(cand))
                Next
            Next
        End Sub
    End Class

    ''' <summary>SPLINE: degree 71, knots 40, weights 41, control points 10, fit points 11; evaluated as a NURBS curve.</summary>
    Public Class Spline
        Inherits Curve
        Private Function Samples() As List(Of (T As Double, P As Point3d))
            Dim pts As New List(Of Point3d), fit As New List(Of Point3d), knots As New List(Of Double), w As New List(Of Double)
            For k = 0 To G.Count - 1
                Select Case G(k).Code
                    Case 10, 11
                        Dim pt = New Point3d(Num(G(k).Value), If(k + 1 < G.Count, Num(G(k + 1).Value), 0), If(k + 2 < G.Count AndAlso G(k + 2).Code = G(k).Code + 20, Num(G(k + 2).Value), 0))
                        If G(k).Code = 10 Then pts.Add(pt) Else fit.Add(pt)
                    Case 40 : knots.Add(Num(G(k).Value))
                    Case 41 : w.Add(Num(G(k).Value))
                End Select
            Next
            Dim deg = GI(71, 3), result As New List(Of (T As Double, P As Point3d))
            ' NURBS evaluation needs more control points than the degree and exactly controlPoints
            ' + degree + 1 knots; for example, degree 3 with 5 control points needs 9 knots. When
            ' these counts do not match, the fit points, or else the control points, are used as a
            ' plain polyline whose parameter is the point index. This means EndParam and lengths
            ' then differ from what AutoCAD computes for the same spline.
            If pts.Count > deg AndAlso knots.Count = pts.Count + deg + 1 Then
                If w.Count <> pts.Count Then w = Enumerable.Repeat(1.0, pts.Count).ToList
                For span = deg To pts.Count - 1
                    If knots(span + 1) <= knots(span) Then Continue For
                    ' Each non-empty knot span is sampled at 33 parameters (the first is skipped
                    ' after the first span so shared ends are not doubled); the spline's length
                    ' and extents therefore come from these chords, not from the exact curve as in
                    ' AutoCAD.
                    For k = 0 To 32
                        If k = 0 AndAlso result.Count > 0 Then Continue For
                        Dim t = knots(span) + (knots(span + 1) - knots(span)) * k / 32
                        result.Add((t, DeBoor(t, span, deg, knots, pts, w)))
                    Next
                Next
            Else
                Dim src = If(fit.Count > 1, fit, pts)
                For k = 0 To src.Count - 1
                    result.Add((k, src(k)))
                Next
            End If
            Return result
        End Function

        Private Shared Function DeBoor(t As Double, span As Integer, deg As Integer, u As List(Of Double), pts As List(Of Point3d), w As List(Of Double)) As Point3d
            Dim h(deg)() As Double, j As Integer
            For j = 0 To deg
                Dim q = pts(span - deg + j), wj = w(span - deg + j)
                h(j) = {q.X * wj, q.Y * wj, q.Z * wj, wj}
            Next
            For r = 1 To deg
                For j = deg To r Step -1
                    Dim i0 = span - deg + j, den = u(i0 + deg - r + 1) - u(i0)
                    Dim a = If(den = 0, 0, (t - u(i0)) / den)
                    For c As Integer = 0 To 3
                        h(j)(c) = (1 - a) * h(j - 1)(c) + a * h(j)(c)
                    Next
                Next
            Next
            Return New Point3d(h(deg)(0) / h(deg)(3), h(deg)(1) / h(deg)(3), h(deg)(2) / h(deg)(3))
        End Function

        Friend Overrides Function GetPath() As Path
            Dim pa As New Path
            For Each s In Samples()
                pa.Add(s.P, 0)
            Next
            pa.Closed = (GI(70) And 1) <> 0 OrElse (pa.V.Count > 2 AndAlso pa.V(0) = pa.V(pa.V.Count - 1))
            If pa.Closed AndAlso pa.V.Count > 2 AndAlso pa.V(0) = pa.V(pa.V.Count - 1) Then pa.V.RemoveAt(pa.V.Count - 1) : pa.B.RemoveAt(pa.B.Count - 1)
            Return pa
        End Function
        Public Overrides ReadOnly Property EndParam As Double
            Get
                Dim s = Samples()
                Return If(s.Count = 0, 0, s(s.Count - 1).T)
            End Get
        End Property
        Public Overrides Function GetDistanceAtParameter(value As Double) As Double
            Dim s = Samples(), len = 0.0
            For k = 1 To s.Count - 1
                If s(k).T > value + 0.000000001 Then Exit For
                len += s(k - 1).P.DistanceTo(s(k).P)
            Next
            Return len
        End Function
    End Class

    ' ===================== texts =====================

    ''' <summary>TEXT (also the base of attribute definitions and references).</summary>
    Public Class DBText
        Inherits Entity
        Friend Overridable ReadOnly Property VerticalCode As Integer = 73

        Public ReadOnly Property TextString As String
            Get
                Return GS(1, "")
            End Get
        End Property
        Public ReadOnly Property Position As Point3d
            Get
                Return ToWcs(GP(10), Nrm)
            End Get
        End Property
        Public ReadOnly Property AlignmentPoint As Point3d
            Get
                Return If(HasGroup(11), ToWcs(GP(11), Nrm), Position)
            End Get
        End Property
        Public ReadOnly Property Normal As Vector3d
            Get
                Return Nrm
            End Get
        End Property
        Public ReadOnly Property Rotation As Double
            Get
                Return GD(50) * Math.PI / 180
            End Get
        End Property
        Public ReadOnly Property Annotative As AnnotativeStates
            Get
                Return AnnoState()
            End Get
        End Property
        Public ReadOnly Property Height As Double
            Get
                Return GD(40)
            End Get
        End Property
        Public ReadOnly Property TextStyleName As String
            Get
                Return GS(7, "Standard")
            End Get
        End Property
        Public ReadOnly Property HorizontalMode As TextHorizontalMode
            Get
                Return CType(GI(72), TextHorizontalMode)
            End Get
        End Property
        Public ReadOnly Property VerticalMode As TextVerticalMode
            Get
                Return CType(GI(VerticalCode), TextVerticalMode)
            End Get
        End Property
        Public ReadOnly Property Oblique As Double
            Get
                Return GD(51) * Math.PI / 180
            End Get
        End Property

        ''' <summary>Box of the text, estimating a character as 0.6 × height × width factor (fonts are not read).</summary>
        Friend Overrides Sub AddBounds(bb As Bounds, depth As Integer)
            If TextString = "" Then Return
            Dim h = GD(40), hm = GI(72), vm = GI(VerticalCode), rot = Rotation
            Dim basePt = If(hm = 0 AndAlso vm = 0, GP(10), GP(11))
            Dim w = TextString.Length * h * 0.6 * GD(41, 1), x0 = 0.0, y0 = 0.0
            Select Case hm
                Case 1, 4 : x0 = -w / 2
                Case 2 : x0 = -w
                Case 3, 5
                    basePt = GP(10) : w = GP(10).DistanceTo(GP(11))
                    rot = Math.Atan2(GD(21) - GD(20), GD(11) - GD(10))
            End Select
            If vm = 2 OrElse hm = 4 Then y0 = -h / 2 Else If vm = 3 Then y0 = -h
            For Each xy In {(x0, y0), (x0 + w, y0), (x0, y0 + h), (x0 + w, y0 + h)}
                Dim x = xy.Item1 * Math.Cos(rot) - xy.Item2 * Math.Sin(rot), y = xy.Item1 * Math.Sin(rot) + xy.Item2 * Math.Cos(rot)
                bb.Add(ToWcs(New Point3d(basePt.X + x, basePt.Y + y, basePt.Z), Nrm))
            Next
        End Sub

        ''' <summary>The groups after "101 Embedded Object" (the MText part of a multiline attribute).</summary>
        Friend Function Embedded() As List(Of DxfPair)
            Dim k = G.FindIndex(Function(p) p.Code = 101)
            Return If(k < 0, Nothing, G.Skip(k + 1).ToList)
        End Function
    End Class

    Public Class AttributeDefinition
        Inherits DBText
        Friend Overrides ReadOnly Property VerticalCode As Integer = 74

        Public ReadOnly Property IsMTextAttributeDefinition As Boolean
            Get
                Return Embedded() IsNot Nothing
            End Get
        End Property
        Public ReadOnly Property Tag As String
            Get
                Return GS(2, "")
            End Get
        End Property
        Public ReadOnly Property Prompt As String
            Get
                Return GS(3, "")
            End Get
        End Property
        Public ReadOnly Property Invisible As Boolean
            Get
                Return (GI(70) And 1) <> 0
            End Get
        End Property
        Public ReadOnly Property Constant As Boolean
            Get
                Return (GI(70) And 2) <> 0
            End Get
        End Property
        Public ReadOnly Property Preset As Boolean
            Get
                Return (GI(70) And 8) <> 0
            End Get
        End Property
        ''' <summary>Group 280 after the tag (the first 280 of newer files is the version number).</summary>
        Public ReadOnly Property LockPositionInBlock As Boolean
            Get
                Dim k = G.FindIndex(Function(p) p.Code = 2)
                For j = k + 1 To G.Count - 1
                    If G(j).Code = 100 OrElse G(j).Code = 101 Then Exit For
                    If G(j).Code = 280 Then Return Num(G(j).Value) <> 0
                Next
                Return False
            End Get
        End Property
    End Class

    Public Class AttributeReference
        Inherits DBText
        Friend Overrides ReadOnly Property VerticalCode As Integer = 74

        Public ReadOnly Property Tag As String
            Get
                Return GS(2, "")
            End Get
        End Property
        Public ReadOnly Property IsMTextAttribute As Boolean
            Get
                Return Embedded() IsNot Nothing
            End Get
        End Property
        ''' <summary>The attribute's text as MText (its embedded MText part, else its single line).</summary>
        Public ReadOnly Property MTextAttribute As MText
            Get
                Dim mt As New MText With {.Dxf = "MTEXT", .Db = Db, .Owner = Owner}
                Dim emb = Embedded()
                If emb IsNot Nothing Then mt.G.AddRange(emb) Else mt.G.Add(New DxfPair(1, TextString))
                Return mt
            End Get
        End Property

        Friend Overrides Sub AddBounds(bb As Bounds, depth As Integer)
            If IsMTextAttribute Then MTextAttribute.AddBounds(bb, depth) Else MyBase.AddBounds(bb, depth)
        End Sub
    End Class

    ''' <summary>MTEXT: contents from groups 3 and 1 with their format codes.</summary>
    Public Class MText
        Inherits Entity

        Public ReadOnly Property Contents As String
            Get
                Dim sb As New System.Text.StringBuilder
                For Each p In G
                    If p.Code = 101 Then Exit For
                    If p.Code = 1 OrElse p.Code = 3 Then sb.Append(p.Value)
                Next
                Return sb.ToString
            End Get
        End Property
        ''' <summary>The contents with the format codes removed.</summary>
        Public ReadOnly Property Text As String
            Get
                Return StripMText(Contents)
            End Get
        End Property
        Public ReadOnly Property Location As Point3d
            Get
                Return GP(10)
            End Get
        End Property
        Public ReadOnly Property Normal As Vector3d
            Get
                Return Nrm
            End Get
        End Property
        Public ReadOnly Property Direction As Vector3d
            Get
                Dim ax = ToWcs(New Point3d(1, 0, 0), Nrm) - New Point3d, ay = ToWcs(New Point3d(0, 1, 0), Nrm) - New Point3d
                If HasGroup(11) Then Return (GP(11) - New Point3d).Unit
                Return ax * Math.Cos(GD(50)) + ay * Math.Sin(GD(50))
            End Get
        End Property
        Public ReadOnly Property Rotation As Double
            Get
                If Not HasGroup(11) Then Return GD(50)
                Dim ax = ToWcs(New Point3d(1, 0, 0), Nrm) - New Point3d, ay = ToWcs(New Point3d(0, 1, 0), Nrm) - New Point3d, d = Direction
                Dim a = Math.Atan2(d.X * ay.X + d.Y * ay.Y + d.Z * ay.Z, d.X * ax.X + d.Y * ax.Y + d.Z * ax.Z)
                Return If(a < 0, a + 2 * Math.PI, a)
            End Get
        End Property
        Public ReadOnly Property Annotative As AnnotativeStates
            Get
                Return AnnoState()
            End Get
        End Property
        Public ReadOnly Property Height As Double
            Get
                Return GD(40)
            End Get
        End Property
        Public ReadOnly Property TextStyleName As String
            Get
                Return GS(7, "Standard")
            End Get
        End Property
        Public ReadOnly Property BackgroundFill As Boolean
            Get
                Return (GI(90) And 3) <> 0
            End Get
        End Property
        Public ReadOnly Property BackgroundFillColor As Color
            Get
                Return Color.FromDxf(GS(63), GS(421))
            End Get
        End Property
        Public ReadOnly Property BackgroundTransparency As Transparency
            Get
                Return Transparency.FromDxf(GS(441))
            End Get
        End Property

        ''' <summary>Box of the text: actual size from groups 42/43 when written, else estimated from the lines.</summary>
        Friend Overrides Sub AddBounds(bb As Bounds, depth As Integer)
            Dim lines = Text.Split({vbCrLf}, StringSplitOptions.None)
            If Text.Trim = "" Then Return
            Dim h = GD(40), w = GD(42), ht = GD(43)
            If w <= 0 Then w = lines.Max(Function(l) l.Length) * h * 0.6 : If GD(41) > 0 Then w = Math.Min(w, GD(41))
            If ht <= 0 Then ht = h + (lines.Length - 1) * h * 5 / 3 * GD(44, 1)
            Dim att = GI(71, 1), x0 = -w * ((att - 1) Mod 3) / 2, yTop = ht * ((att - 1) \ 3) / 2
            Dim dx = Direction.Unit, dy = Nrm.Unit.Cross(dx)
            For Each xy In {(x0, yTop), (x0 + w, yTop), (x0, yTop - ht), (x0 + w, yTop - ht)}
                bb.Add(Location + dx * xy.Item1 + dy * xy.Item2)
            Next
        End Sub
    End Class

    Public Class MLeader
        Inherits Entity

        ''' <summary>Content base point, text location and leader points (groups 10 and 12).</summary>
        Friend Overrides Sub AddBounds(bb As Bounds, depth As Integer)
            For k = 0 To G.Count - 3
                If (G(k).Code = 10 OrElse G(k).Code = 12) AndAlso G(k + 1).Code = G(k).Code + 10 Then
                    bb.Add(New Point3d(Num(G(k).Value), Num(G(k + 1).Value), If(G(k + 2).Code = G(k).Code + 20, Num(G(k + 2).Value), 0)))
                End If
            Next
        End Sub
        ''' <summary>The leader's text (group 304 of its context data, before the leaders), Nothing when it has none.</summary>
        Public ReadOnly Property MText As MText
            Get
                Dim t = G.TakeWhile(Function(p) p.Code <> 302).Where(Function(p) p.Code = 304).Select(Function(p) p.Value).FirstOrDefault
                If t Is Nothing Then Return Nothing
                Dim mt As New MText With {.Dxf = "MTEXT", .Db = Db, .Owner = Owner}
                mt.G.AddRange({New DxfPair(1, t), New DxfPair(10, GS(12, "0")), New DxfPair(20, GS(22, "0")), New DxfPair(30, GS(32, "0")), New DxfPair(40, GS(41, "0"))})
                Return mt
            End Get
        End Property
    End Class

    ' ===================== blocks, tables =====================

    ''' <summary>INSERT: a reference of a block definition, with the ATTRIBs that followed it.</summary>
    Public Class BlockReference
        Inherits Entity
        Friend Btr As BlockTableRecord
        Friend ReadOnly Attributes As New List(Of AttributeReference)

        Public ReadOnly Property Name As String
            Get
                Return If(Btr Is Nothing, GS(2, ""), Btr.Name)
            End Get
        End Property
        Public ReadOnly Property BlockTableRecord As ObjectId
            Get
                Return If(Btr Is Nothing, ObjectId.Null, Btr.ObjectId)
            End Get
        End Property
        Public ReadOnly Property AttributeCollection As AttributeCollection
            Get
                Return New AttributeCollection(Attributes.Select(Function(a) a.ObjectId))
            End Get
        End Property
        Public ReadOnly Property Position As Point3d
            Get
                Return ToWcs(GP(10), Nrm)
            End Get
        End Property
        Public ReadOnly Property Normal As Vector3d
            Get
                Return Nrm
            End Get
        End Property
        Public ReadOnly Property Rotation As Double
            Get
                Return GD(50) * Math.PI / 180
            End Get
        End Property
        Public ReadOnly Property ScaleFactors As Scale3d
            Get
                Return New Scale3d(GD(41, 1), GD(42, 1), GD(43, 1))
            End Get
        End Property
        Public ReadOnly Property Annotative As AnnotativeStates
            Get
                Return AnnoState()
            End Get
        End Property

        ''' <summary>Block contents (without attribute definitions) moved into place, grid of a MINSERT included, plus the attributes.</summary>
        Friend Overrides Sub AddBounds(bb As Bounds, depth As Integer)
            If depth > 20 Then Return
            Dim inner As New Bounds
            For Each e In If(Btr Is Nothing, New List(Of Entity), Btr.Entities)
                If Not TypeOf e Is AttributeDefinition Then e.AddBounds(inner, depth + 1)
            Next
            If Not inner.Empty Then
                Dim o = Btr.Origin, sc = ScaleFactors, rot = Rotation, ins = GP(10)
                For col = 0 To Math.Max(1, GI(70, 1)) - 1
                    For row = 0 To Math.Max(1, GI(71, 1)) - 1
                        Dim cx = col * GD(44), ry = row * GD(45)
                        inner.AddCorners(bb, Function(p)
                                                 Dim x = (p.X - o.X) * sc.X + cx, y = (p.Y - o.Y) * sc.Y + ry
                                                 Return ToWcs(New Point3d(ins.X + x * Math.Cos(rot) - y * Math.Sin(rot), ins.Y + x * Math.Sin(rot) + y * Math.Cos(rot), ins.Z + (p.Z - o.Z) * sc.Z), Nrm)
                                             End Function)
                    Next
                Next
            End If
            For Each a In Attributes
                If (a.GI(70) And 1) = 0 Then a.AddBounds(bb, depth + 1)
            Next
        End Sub
    End Class

    ''' <summary>MINSERT: an INSERT with the AcDbMInsertBlock subclass, a grid of columns (70) and rows (71).</summary>
    Public Class MInsertBlock
        Inherits BlockReference
    End Class

    Public Class AttributeCollection
        Implements IEnumerable
        Private ReadOnly ids As List(Of ObjectId)

        Friend Sub New(ids As IEnumerable(Of ObjectId))
            Me.ids = ids.ToList
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return ids.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return ids.GetEnumerator
        End Function
    End Class

    ''' <summary>ACAD_TABLE: rows 91, columns 92, one cell per group 171 with its text in 2/1 (or 302).</summary>
    Public Class Table
        Inherits BlockReference

        ''' <summary>
        ''' RowsCollection and ColumnsCollection here carry only a Count, and Cell carries only
        ''' TextString, while AutoCAD's Table exposes row heights, column widths, cell styles, merge
        ''' ranges and more through these objects.
        ''' </summary>
        Public ReadOnly Property Rows As RowsCollection
            Get
                Return New RowsCollection(GI(91))
            End Get
        End Property
        Public ReadOnly Property Columns As ColumnsCollection
            Get
                Return New ColumnsCollection(GI(92))
            End Get
        End Property
        Public ReadOnly Property Cells As CellRange
            Get
                Return New CellRange(Me)
            End Get
        End Property

        Friend Function CellTexts() As List(Of String)
            Dim result As New List(Of String), sb As System.Text.StringBuilder = Nothing, alt As String = Nothing
            Dim flush = Sub()
                            If sb IsNot Nothing Then result.Add(If(sb.Length > 0, sb.ToString, If(alt, "")))
                        End Sub
            For Each p In G
                If p.Code = 171 Then
                    flush() : sb = New System.Text.StringBuilder : alt = Nothing
                ElseIf sb IsNot Nothing AndAlso (p.Code = 1 OrElse p.Code = 2) Then
                    sb.Append(p.Value)
                ElseIf sb IsNot Nothing AndAlso p.Code = 302 AndAlso alt Is Nothing Then
                    alt = p.Value
                End If
            Next
            flush()
            Return result
        End Function
    End Class

    Public Class RowsCollection
        Public ReadOnly Property Count As Integer
        Friend Sub New(count As Integer)
            Me.Count = count
        End Sub
    End Class

    Public Class ColumnsCollection
        Public ReadOnly Property Count As Integer
        Friend Sub New(count As Integer)
            Me.Count = count
        End Sub
    End Class

    Public Class CellRange
        Private ReadOnly table As Table
        Friend Sub New(table As Table)
            Me.table = table
        End Sub
        Default Public ReadOnly Property Item(row As Integer, column As Integer) As Cell
            Get
                ' Cells are taken in file order as row × columns + column, so for example row 2,
                ' column 1 of a 3-column table is the eighth text. Merged or missing cells shift
                ' this mapping, unlike AutoCAD, which addresses each cell directly.
                Dim texts = table.CellTexts, k = row * table.Columns.Count + column
                Return New Cell(If(k < texts.Count, texts(k), ""))
            End Get
        End Property
    End Class

    Public Class Cell
        Public ReadOnly Property TextString As String
        Friend Sub New(text As String)
            TextString = text
        End Sub
    End Class

    ' ===================== other entities =====================

    ''' <summary>HATCH: pattern 2, solid 70, associativity 71, loops 91 (polyline and edge paths), style 75.</summary>
    Public Class Hatch
        Inherits Entity

        Public ReadOnly Property PatternName As String
            Get
                Return GS(2, "")
            End Get
        End Property
        Public ReadOnly Property PatternAngle As Double
            Get
                Return GD(52) * Math.PI / 180
            End Get
        End Property
        Public ReadOnly Property PatternScale As Double
            Get
                Return GD(41, 1)
            End Get
        End Property
        Public ReadOnly Property PatternDouble As Boolean
            Get
                Return GI(77) <> 0
            End Get
        End Property
        Public ReadOnly Property Associative As Boolean
            Get
                Return GI(71) <> 0
            End Get
        End Property
        Public ReadOnly Property HatchStyle As HatchStyle
            Get
                Return CType(GI(75), HatchStyle)
            End Get
        End Property
        Public ReadOnly Property NumberOfLoops As Integer
            Get
                Return GI(91)
            End Get
        End Property
        Public ReadOnly Property Annotative As AnnotativeStates
            Get
                Return AnnoState()
            End Get
        End Property

        ''' <summary>Net area: each loop's area, islands (loops inside an odd number of others) subtracted.</summary>
        Public ReadOnly Property Area As Double
            Get
                Dim loops = ReadLoops(), polys = loops.Select(Function(l) l.Polygon).ToList, total = 0.0
                For k = 0 To loops.Count - 1
                    If polys(k).Count = 0 Then Continue For
                    Dim depth = 0
                    For j = 0 To loops.Count - 1
                        If j <> k AndAlso Inside(polys(k)(0), polys(j)) Then depth += 1
                    Next
                    total += If(depth Mod 2 = 0, 1, -1) * loops(k).Area
                Next
                Return Math.Abs(total)
            End Get
        End Property

        Private Shared Function Inside(pt As Point3d, poly As List(Of Point3d)) As Boolean
            Dim result = False
            For k = 0 To poly.Count - 1
                Dim a = poly(k), b = poly((k + 1) Mod poly.Count)
                If (a.Y > pt.Y) <> (b.Y > pt.Y) AndAlso pt.X < (b.X - a.X) * (pt.Y - a.Y) / (b.Y - a.Y) + a.X Then result = Not result
            Next
            Return result
        End Function

        Friend Overrides Sub AddBounds(bb As Bounds, depth As Integer)
            For Each l In ReadLoops()
                l.AddBounds(bb)
            Next
        End Sub

        ''' <summary>The boundary loops as closed paths in the hatch's plane.</summary>
        Private Function ReadLoops() As List(Of Path)
            Dim result As New List(Of Path), k = G.FindIndex(Function(p) p.Code = 91)
            If k < 0 Then Return result
            Dim z = GD(30), n = Nrm, count = CInt(Num(G(k).Value))
            k += 1
            Dim nextVal = Function(code As Integer) As Double
                              While k < G.Count AndAlso G(k).Code <> code
                                  k += 1
                              End While
                              k += 1
                              Return If(k - 1 < G.Count, Num(G(k - 1).Value), 0)
                          End Function
            Dim peek = Function() If(k < G.Count, G(k).Code, -1)
            For l = 1 To count
                Dim pa As New Path With {.Closed = True, .N = n}
                Dim flags = CInt(nextVal(92))
                If (flags And 2) <> 0 Then
                    Dim hasBulge = nextVal(72) <> 0
                    nextVal(73)
                    Dim nv = CInt(nextVal(93))
                    For v = 1 To nv
                        Dim x = nextVal(10), y = nextVal(20), b = 0.0
                        If hasBulge AndAlso peek() = 42 Then b = nextVal(42)
                        pa.Add(New Point3d(x, y, z), b)
                    Next
                Else
                    Dim ne = CInt(nextVal(93))
                    For e = 1 To ne
                        Select Case CInt(nextVal(72))
                            Case 1
                                pa.Add(New Point3d(nextVal(10), nextVal(20), z), 0)
                                nextVal(11) : nextVal(21)
                            Case 2
                                Dim cx = nextVal(10), cy = nextVal(20), r = nextVal(40), a0 = nextVal(50), a1 = nextVal(51), ccw = nextVal(73) <> 0
                                If Not ccw Then a0 = -a0 : a1 = -a1
                                Dim sw = (If(ccw, a1 - a0, a0 - a1) Mod 360 + 360) Mod 360
                                If sw = 0 Then sw = 360
                                a0 *= Math.PI / 180
                                pa.Add(New Point3d(cx + r * Math.Cos(a0), cy + r * Math.Sin(a0), z), Math.Tan(If(ccw, 1, -1) * sw * Math.PI / 180 / 4))
                            Case 3
                                Dim cx = nextVal(10), cy = nextVal(20), mx = nextVal(11), my = nextVal(21), ratio = nextVal(40)
                                Dim a0 = nextVal(50) * Math.PI / 180, a1 = nextVal(51) * Math.PI / 180, ccw = nextVal(73) <> 0
                                If Not ccw Then a0 = -a0 : a1 = -a1
                                Dim sw = If(ccw, a1 - a0, a0 - a1)
                                While sw <= 0 : sw += 2 * Math.PI : End While
                                For s = 0 To 63
                                    Dim t = a0 + If(ccw, 1, -1) * sw * s / 64
                                    pa.Add(New Point3d(cx + mx * Math.Cos(t) - my * ratio * Math.Sin(t), cy + my * Math.Cos(t) + mx * ratio * Math.Sin(t), z), 0)
                                Next
                            Case 4
                                nextVal(94) : nextVal(73) : nextVal(74)
                                Dim nk = CInt(nextVal(95)), nc = CInt(nextVal(96))
                                For s = 1 To nk : nextVal(40) : Next
                                For s = 1 To nc
                                    pa.Add(New Point3d(nextVal(10), nextVal(20), z), 0)
                                    If peek() = 42 Then nextVal(42)
                                Next
                                If peek() = 97 AndAlso k + 1 < G.Count AndAlso (G(k + 1).Code = 11 OrElse G(k + 1).Code = 12) Then
                                    Dim nf = CInt(nextVal(97))
                                    For s = 1 To nf : nextVal(11) : nextVal(21) : Next
                                    If peek() = 12 Then nextVal(12) : nextVal(22) : nextVal(13) : nextVal(23)
                                End If
                        End Select
                    Next
                End If
                If peek() = 97 Then
                    Dim ns = CInt(nextVal(97))
                    For s = 1 To ns : nextVal(330) : Next
                End If
                result.Add(pa)
            Next
            Return result
        End Function
    End Class

    Public Class DBPoint
        Inherits Entity
        Public ReadOnly Property Position As Point3d
            Get
                Return GP(10)
            End Get
        End Property
    End Class

    ''' <summary>SOLID: corners 10-13 in the entity's plane.</summary>
    Public Class Solid
        Inherits Entity
        Friend Overrides Sub AddBounds(bb As Bounds, depth As Integer)
            For Each c As Integer In {10, 11, 12, 13}
                If HasGroup(c) Then bb.Add(ToWcs(GP(c), Nrm))
            Next
        End Sub
    End Class

    ''' <summary>3DFACE.</summary>
    Public Class Face
        Inherits Entity
    End Class

    Public Class Viewport
        Inherits Entity
        Friend Overrides Sub AddBounds(bb As Bounds, depth As Integer)
            Dim c = GP(10), w = GD(40) / 2, h = GD(41) / 2
            bb.Add(New Point3d(c.X - w, c.Y - h, c.Z)) : bb.Add(New Point3d(c.X + w, c.Y + h, c.Z))
        End Sub
    End Class

    ''' <summary>A dimension; its geometry is its anonymous block (group 2).</summary>
    Public MustInherit Class Dimension
        Inherits Entity

        ''' <summary>Override text (group 1): "" = measured value, "&lt;&gt;" stands for it.</summary>
        Public ReadOnly Property DimensionText As String
            Get
                Return GS(1, "")
            End Get
        End Property

        Friend Overrides Sub AddBounds(bb As Bounds, depth As Integer)
            Dim blk = If(Db Is Nothing, Nothing, TryCast(Db.Blocks.Find(GS(2, "")), BlockTableRecord))
            If blk Is Nothing OrElse blk.Entities.Count = 0 OrElse depth > 20 Then MyBase.AddBounds(bb, depth) : Return
            Dim inner As New Bounds, off = GP(12)
            For Each e In blk.Entities
                e.AddBounds(inner, depth + 1)
            Next
            If Not inner.Empty Then inner.AddCorners(bb, Function(p) New Point3d(p.X + off.X, p.Y + off.Y, p.Z + off.Z))
        End Sub
    End Class

    ''' <summary>
    ''' The dimension classes have no members of their own in this stub, whereas AutoCAD's versions
    ''' expose their definition points, measurement and style properties.
    ''' </summary>
    Public Class RotatedDimension
        Inherits Dimension
    End Class
    Public Class AlignedDimension
        Inherits Dimension
    End Class
    Public Class LineAngularDimension2
        Inherits Dimension
    End Class
    Public Class DiametricDimension
        Inherits Dimension
    End Class
    Public Class RadialDimension
        Inherits Dimension
    End Class
    Public Class Point3AngularDimension
        Inherits Dimension
    End Class
    Public Class OrdinateDimension
        Inherits Dimension
    End Class
    Public Class ArcDimension
        Inherits Dimension
    End Class
    Public Class RadialDimensionLarge
        Inherits Dimension
    End Class

End Namespace
