' Stand-in for the CAD program's managed API (not the real one): evaluation of selection filters
' as the CAD program's ssget "X" does it (group tests, wildcards, -4 logical and relational operators).
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    Friend Module SelectionFilterEval

        ''' <summary>A filter item: a logical group (AND, OR, XOR, NOT) or a group test with its relational operator ("" = equal).</summary>
        Private Class Node
            Friend Op As String
            Friend Children As List(Of Node)
            Friend Value As TypedValue
        End Class

        ''' <summary>The ids of the entities of model space and the paper-space layouts (in tab order) that pass every filter item.</summary>
        Friend Function Run(db As Database, filter As TypedValue()) As List(Of ObjectId)
            Dim k = 0, tree = ParseList(filter, k), result As New List(Of ObjectId)
            For Each r In db.LayoutRecords
                For Each e In r.Entities
                    If Not e.Erased AndAlso tree.All(Function(n) Eval(n, e)) Then result.Add(e.ObjectId)
                Next
            Next
            Return result
        End Function

        Private Function ParseList(f As TypedValue(), ByRef k As Integer) As List(Of Node)
            Dim list As New List(Of Node)
            While k < f.Length
                Dim tv = f(k)
                k += 1
                If tv.TypeCode <> -4 Then
                    list.Add(New Node With {.Op = "", .Value = tv})
                    Continue While
                End If
                Dim s = CStr(tv.Value).Trim.ToUpperInvariant
                If s.Length > 2 AndAlso s.StartsWith("<") Then
                    list.Add(New Node With {.Op = s.Substring(1), .Children = ParseList(f, k)})
                ElseIf s.Length > 2 AndAlso s.EndsWith(">") Then
                    Return list
                ElseIf k < f.Length Then
                    list.Add(New Node With {.Op = s, .Value = f(k)})
                    k += 1
                End If
            End While
            Return list
        End Function

        Private Function Eval(n As Node, e As Entity) As Boolean
            If n.Children Is Nothing Then Return Test(n.Op, n.Value, e)
            Dim results = n.Children.Select(Function(c) Eval(c, e)).ToList
            ' The CAD program's filter syntax gives NOT exactly one operand and XOR exactly two,
            ' but this stub takes any number: NOT is true when any operand fails, and XOR is true
            ' when an odd count of operands pass.
            Select Case n.Op
                Case "OR" : Return results.Any(Function(b) b)
                Case "XOR" : Return results.Where(Function(b) b).Count Mod 2 = 1
                Case "NOT" : Return Not results.All(Function(b) b)
                Case Else : Return results.All(Function(b) b)
            End Select
        End Function

        Private Function IsStringCode(code As Integer) As Boolean
            Return (code >= 0 AndAlso code <= 9) OrElse (code >= 100 AndAlso code <= 105) OrElse (code >= 300 AndAlso code <= 369) OrElse
                (code >= 390 AndAlso code <= 399) OrElse (code >= 410 AndAlso code <= 419) OrElse (code >= 430 AndAlso code <= 439) OrElse
                (code >= 470 AndAlso code <= 481) OrElse code = 999 OrElse (code >= 1000 AndAlso code <= 1009)
        End Function

        ''' <summary>The entity's value of a group: 0 type, 8 layer, 2 block or pattern name, 6 linetype, 410 layout,
        ''' the entity groups with their defaults (62 256, 67 0, 370 -1, 48 1, 60 0), else the first such DXF group.</summary>
        Private Function GroupValue(e As Entity, code As Integer) As String
            Select Case code
                Case 0 : Return e.Dxf
                Case 8 : Return e.Layer
                Case 6 : Return e.Linetype
                Case 2
                    If TypeOf e Is BlockReference Then Return CType(e, BlockReference).Name
                    If TypeOf e Is Hatch Then Return CType(e, Hatch).PatternName
                Case 410 : Return e.LayoutName
                Case 62 : Return If(e.C(62), "256")
                Case 67 : Return If(e.C(67), "0")
                Case 370 : Return If(e.C(370), "-1")
                Case 48 : Return If(e.C(48), "1")
                Case 60 : Return If(e.C(60), "0")
                Case 347, 420, 440 : Return e.C(code)
                Case 70 : Return e.GS(70, If(TypeOf e Is Curve OrElse TypeOf e Is Hatch, "0", Nothing))
            End Select
            Return e.GS(code)
        End Function

        Private Function Compare(op As String, a As Double, b As Double) As Boolean
            Select Case op
                Case "", "=" : Return Math.Abs(a - b) <= 0.0000000001
                Case "!=", "/=", "<>" : Return Math.Abs(a - b) > 0.0000000001
                Case "<" : Return a < b
                Case "<=" : Return a <= b
                Case ">" : Return a > b
                Case ">=" : Return a >= b
                Case "&" : Return (CLng(a) And CLng(b)) <> 0
                Case "&=" : Return (CLng(a) And CLng(b)) = CLng(b)
                Case "*" : Return True
            End Select
            Return False
        End Function

        Private Function Test(op As String, tv As TypedValue, e As Entity) As Boolean
            Dim code As Integer = tv.TypeCode
            If op = "*" Then Return True
            If TypeOf tv.Value Is Point3d Then
                If Not e.HasGroup(code) Then Return False
                Dim want = CType(tv.Value, Point3d), have = e.GP(code), ops = op.Split(","c)
                Dim opAt = Function(i As Integer) If(ops.Length = 3, ops(i).Trim, op)
                Return Compare(opAt(0), have.X, want.X) AndAlso Compare(opAt(1), have.Y, want.Y) AndAlso Compare(opAt(2), have.Z, want.Z)
            End If
            Dim actual = GroupValue(e, code)
            If actual Is Nothing Then Return False
            If IsStringCode(code) Then
                Dim m = WcMatch(actual, If(tv.Value, "").ToString)
                Return If(op = "!=" OrElse op = "/=" OrElse op = "<>", Not m, m)
            End If
            ' As in the CAD program, a text value for a number group matches nothing.
            If TypeOf tv.Value Is String Then Return False
            Return Compare(op, DBObject.Num(actual), Convert.ToDouble(tv.Value, Globalization.CultureInfo.InvariantCulture))
        End Function

        ''' <summary>Wildcard match as wcmatch, ignoring case: * ? # @ . [..] [~..], comma alternatives, leading ~ negation, ` escape.</summary>
        Friend Function WcMatch(text As String, pattern As String, Optional ignoreCase As Boolean = True) As Boolean
            Dim alts As New List(Of String), cur As New System.Text.StringBuilder, inSet = False, j = 0
            While j < pattern.Length
                Dim c = pattern(j)
                If c = "`"c AndAlso j + 1 < pattern.Length Then
                    cur.Append(c).Append(pattern(j + 1)) : j += 2 : Continue While
                End If
                If c = "["c Then inSet = True Else If c = "]"c Then inSet = False
                If c = ","c AndAlso Not inSet Then alts.Add(cur.ToString) : cur.Clear() Else cur.Append(c)
                j += 1
            End While
            alts.Add(cur.ToString)
            Dim t = If(ignoreCase, text.ToUpperInvariant, text)
            For Each a In alts
                Dim neg = a.StartsWith("~"), body = If(neg, a.Substring(1), a)
                If MatchAt(t, 0, If(ignoreCase, body.ToUpperInvariant, body), 0) <> neg Then Return True
            Next
            Return False
        End Function

        Private Function MatchAt(t As String, i As Integer, p As String, j As Integer) As Boolean
            If j = p.Length Then Return i = t.Length
            Dim c = p(j)
            Select Case c
                Case "*"c
                    For k = i To t.Length
                        If MatchAt(t, k, p, j + 1) Then Return True
                    Next
                    Return False
                Case "?"c : Return i < t.Length AndAlso MatchAt(t, i + 1, p, j + 1)
                Case "#"c : Return i < t.Length AndAlso Char.IsDigit(t(i)) AndAlso MatchAt(t, i + 1, p, j + 1)
                Case "@"c : Return i < t.Length AndAlso Char.IsLetter(t(i)) AndAlso MatchAt(t, i + 1, p, j + 1)
                Case "."c : Return i < t.Length AndAlso Not Char.IsLetterOrDigit(t(i)) AndAlso MatchAt(t, i + 1, p, j + 1)
                Case "`"c
                    If j + 1 < p.Length Then Return i < t.Length AndAlso t(i) = p(j + 1) AndAlso MatchAt(t, i + 1, p, j + 2)
                Case "["c
                    Dim close = p.IndexOf("]"c, j + 2)
                    If close > 0 AndAlso i < t.Length Then
                        Dim chars = p.Substring(j + 1, close - j - 1), neg = chars.Length > 1 AndAlso chars(0) = "~"c, hit = False
                        If neg Then chars = chars.Substring(1)
                        For k = 0 To chars.Length - 1
                            If k + 2 < chars.Length AndAlso chars(k + 1) = "-"c Then
                                hit = hit Or (t(i) >= chars(k) AndAlso t(i) <= chars(k + 2)) : k += 2
                            Else
                                hit = hit Or t(i) = chars(k)
                            End If
                        Next
                        Return hit <> neg AndAlso MatchAt(t, i + 1, p, close + 1)
                    End If
                    If close > 0 Then Return False
            End Select
            Return i < t.Length AndAlso t(i) = c AndAlso MatchAt(t, i + 1, p, j + 1)
        End Function
    End Module

End Namespace
