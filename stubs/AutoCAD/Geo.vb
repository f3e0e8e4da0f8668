' Stand-in for the CAD program's managed API (not the real one): internal geometry helpers
' (object coordinate systems, boxes, polylines with bulges) and the MText format-code stripper.
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    Friend Module Geo
        Friend ReadOnly ZAxis As New Vector3d(0, 0, 1)

        ''' <summary>Object coordinates (OCS of the normal, arbitrary-axis rule) to world coordinates.</summary>
        Friend Function ToWcs(p As Point3d, n As Vector3d) As Point3d
            n = n.Unit
            If Math.Abs(n.X) < 0.000000000001 AndAlso Math.Abs(n.Y) < 0.000000000001 AndAlso n.Z > 0 Then Return p
            Dim ax = If(Math.Abs(n.X) < 1 / 64 AndAlso Math.Abs(n.Y) < 1 / 64, New Vector3d(0, 1, 0).Cross(n), ZAxis.Cross(n)).Unit
            Dim ay = n.Cross(ax).Unit
            Return New Point3d + ax * p.X + ay * p.Y + n * p.Z
        End Function

        ''' <summary>The MText contents without format codes: \P (and \X, \N) give line breaks, \~ a space,
        ''' \S stacks keep their parts, \U+xxxx a character; font, height, colour and other codes and braces go.</summary>
        Friend Function StripMText(s As String) As String
            Dim sb As New System.Text.StringBuilder, k = 0
            Dim skipTo = Sub(ch As Char)
                             Dim e = s.IndexOf(ch, k)
                             k = If(e < 0, s.Length, e + 1)
                         End Sub
            While k < s.Length
                Dim ch = s(k)
                If ch = "{"c OrElse ch = "}"c Then k += 1 : Continue While
                If ch <> "\"c OrElse k + 1 >= s.Length Then sb.Append(ch) : k += 1 : Continue While
                Dim code = s(k + 1)
                k += 2
                Select Case code
                    Case "P"c, "X"c, "N"c : sb.Append(vbCrLf)
                    Case "~"c : sb.Append(" "c)
                    Case "L"c, "l"c, "O"c, "o"c, "K"c, "k"c
                    Case "f"c, "F"c, "H"c, "W"c, "Q"c, "T"c, "A"c, "C"c, "c"c, "p"c : skipTo(";"c)
                    Case "S"c
                        While k < s.Length AndAlso s(k) <> ";"c
                            If s(k) = "\"c AndAlso k + 1 < s.Length Then k += 1
                            sb.Append(s(k)) : k += 1
                        End While
                        k += 1
                    Case "U"c
                        If k + 4 < s.Length AndAlso s(k) = "+"c Then
                            sb.Append(ChrW(Convert.ToInt32(s.Substring(k + 1, 4), 16))) : k += 5
                        Else
                            sb.Append(code)
                        End If
                    Case Else : sb.Append(code)
                End Select
            End While
            Return sb.ToString
        End Function
    End Module

    ''' <summary>An axis-aligned box being filled with points.</summary>
    Friend Class Bounds
        Friend Empty As Boolean = True
        Private x0, y0, z0, x1, y1, z1 As Double

        Friend Sub Add(p As Point3d)
            If Empty Then
                x0 = p.X : y0 = p.Y : z0 = p.Z : x1 = p.X : y1 = p.Y : z1 = p.Z : Empty = False
            Else
                x0 = Math.Min(x0, p.X) : y0 = Math.Min(y0, p.Y) : z0 = Math.Min(z0, p.Z)
                x1 = Math.Max(x1, p.X) : y1 = Math.Max(y1, p.Y) : z1 = Math.Max(z1, p.Z)
            End If
        End Sub

        ''' <summary>Adds the eight corners of this box, mapped by f, to another box.</summary>
        Friend Sub AddCorners(target As Bounds, f As Func(Of Point3d, Point3d))
            For Each x In {x0, x1}
                For Each y In {y0, y1}
                    For Each z In {z0, z1}
                        target.Add(f(New Point3d(x, y, z)))
                    Next
                Next
            Next
        End Sub

        Friend Function ToExtents() As Extents3d
            Return New Extents3d(New Point3d(x0, y0, z0), New Point3d(x1, y1, z1))
        End Function
    End Class

    ''' <summary>A polyline in object coordinates: vertices, the bulge of the segment after each vertex, closed flag, normal.</summary>
    Friend Class Path
        Friend ReadOnly V As New List(Of Point3d), B As New List(Of Double)
        Friend Closed As Boolean
        Friend N As Vector3d = ZAxis

        Friend Sub Add(p As Point3d, bulge As Double)
            V.Add(p) : B.Add(bulge)
        End Sub

        Friend ReadOnly Property SegCount As Integer
            Get
                Return If(V.Count < 2, 0, If(Closed, V.Count, V.Count - 1))
            End Get
        End Property

        Friend Function Wcs(p As Point3d) As Point3d
            Return ToWcs(p, N)
        End Function

        ''' <summary>Centre, radius, start angle and signed sweep of a bulge segment (bulge ≠ 0).</summary>
        Private Sub ArcOf(k As Integer, ByRef cx As Double, ByRef cy As Double, ByRef r As Double, ByRef a0 As Double, ByRef sweep As Double)
            Dim a = V(k), c = V((k + 1) Mod V.Count), bu = B(k)
            Dim ux = c.X - a.X, uy = c.Y - a.Y, len = Math.Sqrt(ux * ux + uy * uy)
            Dim dist = len / 2 * (1 - bu * bu) / (2 * bu)
            cx = (a.X + c.X) / 2 - uy / len * dist : cy = (a.Y + c.Y) / 2 + ux / len * dist
            r = len / 2 * (1 + bu * bu) / (2 * Math.Abs(bu))
            a0 = Math.Atan2(a.Y - cy, a.X - cx) : sweep = 4 * Math.Atan(bu)
        End Sub

        Private Function IsArc(k As Integer) As Boolean
            Return B(k) <> 0 AndAlso V(k).DistanceTo(V((k + 1) Mod V.Count)) > 0
        End Function

        Friend Function SegLength(k As Integer) As Double
            If Not IsArc(k) Then Return V(k).DistanceTo(V((k + 1) Mod V.Count))
            Dim cx, cy, r, a0, sw As Double
            ArcOf(k, cx, cy, r, a0, sw)
            Return r * Math.Abs(sw)
        End Function

        ''' <summary>Length from the start to a parameter (segment number plus fraction).</summary>
        Friend Function Length(param As Double) As Double
            Dim total = 0.0
            For k = 0 To SegCount - 1
                If param <= k Then Exit For
                total += SegLength(k) * Math.Min(1, param - k)
            Next
            Return total
        End Function

        ''' <summary>Enclosed area (as if closed): shoelace plus the bulge segments; non-planar outlines by their vector area.</summary>
        Friend Function Area() As Double
            If V.Count < 2 Then Return 0
            Dim sum = 0.0, cross As New Vector3d
            Dim planar = V.All(Function(p) Math.Abs(p.Z - V(0).Z) < 0.000000001)
            For k = 0 To V.Count - 1
                Dim a = V(k), c = V((k + 1) Mod V.Count)
                sum += (a.X * c.Y - c.X * a.Y) / 2
                cross = cross + (a - New Point3d).Cross(c - New Point3d)
                If k < SegCount AndAlso IsArc(k) Then
                    Dim cx, cy, r, a0, sw As Double
                    ArcOf(k, cx, cy, r, a0, sw)
                    sum += Math.Sign(sw) * r * r / 2 * (Math.Abs(sw) - Math.Sin(Math.Abs(sw)))
                End If
            Next
            Return If(planar, Math.Abs(sum), cross.Length / 2)
        End Function

        ''' <summary>The outline with arcs split into short chords (object coordinates).</summary>
        Friend Function Polygon() As List(Of Point3d)
            Dim result As New List(Of Point3d)
            For k = 0 To V.Count - 1
                result.Add(V(k))
                If k < SegCount AndAlso IsArc(k) Then
                    Dim cx, cy, r, a0, sw As Double
                    ArcOf(k, cx, cy, r, a0, sw)
                    Dim steps = Math.Max(2, CInt(Math.Ceiling(Math.Abs(sw) / (Math.PI / 72))))
                    For j = 1 To steps - 1
                        Dim t = a0 + sw * j / steps
                        result.Add(New Point3d(cx + r * Math.Cos(t), cy + r * Math.Sin(t), V(k).Z))
                    Next
                End If
            Next
            Return result
        End Function

        ''' <summary>Adds the outline's world box: vertices and, for arcs, their quadrant points (sampled off the XY plane).</summary>
        Friend Sub AddBounds(bb As Bounds)
            Dim flat = Math.Abs(N.X) < 0.000000000001 AndAlso Math.Abs(N.Y) < 0.000000000001
            If Not flat Then
                For Each p In Polygon()
                    bb.Add(Wcs(p))
                Next
                Return
            End If
            For k = 0 To V.Count - 1
                bb.Add(Wcs(V(k)))
                If k < SegCount AndAlso IsArc(k) Then
                    Dim cx, cy, r, a0, sw As Double
                    ArcOf(k, cx, cy, r, a0, sw)
                    For q = 0 To 3
                        Dim ang = q * Math.PI / 2, rel = If(sw > 0, ang - a0, a0 - ang)
                        rel -= Math.Floor(rel / (2 * Math.PI)) * 2 * Math.PI
                        If rel <= Math.Abs(sw) Then bb.Add(Wcs(New Point3d(cx + r * Math.Cos(ang), cy + r * Math.Sin(ang), V(k).Z)))
                    Next
                End If
            Next
        End Sub
    End Class

End Namespace
