' Stand-in for the CAD program's managed API (not the real one): the ASCII DXF reader that fills
' a Database. It reads the HEADER ($LUPREC), TABLES, BLOCKS, ENTITIES and OBJECTS sections and
' skips the rest; a file with only an ENTITIES section gets the usual defaults (layer "0", ...).

Namespace Autodesk.AutoCAD.DatabaseServices

    Friend NotInheritable Class DxfReader

        Friend Shared Function ParseHandle(s As String) As Long
            Dim v As Long
            Long.TryParse(If(s, "").Trim, Globalization.NumberStyles.HexNumber, Globalization.CultureInfo.InvariantCulture, v)
            Return v
        End Function

        ''' <summary>One DXF record: the value of its 0 group and the groups up to the next 0 group.</summary>
        Private Class Rec
            Friend Type As String
            Friend ReadOnly Groups As New List(Of DxfPair)
        End Class

        Private ReadOnly db As Database
        Private ReadOnly all As New List(Of DBObject)
        Private ReadOnly xdictOf As New Dictionary(Of DBObject, Long)
        Private ReadOnly entriesOf As New Dictionary(Of DBDictionary, List(Of KeyValuePair(Of String, Long)))
        Private ReadOnly pending As New List(Of Entity)
        Private ReadOnly byHandle As New Dictionary(Of Long, DBObject)

        Private Sub New(db As Database)
            Me.db = db
        End Sub

        Friend Shared Sub Read(db As Database, fileName As String)
            Dim r As New DxfReader(db)
            r.Parse(Records(IO.File.ReadAllBytes(fileName)))
            r.Finish()
        End Sub

        ''' <summary>Splits the file into records (UTF-8, else Latin-1 text; \U+xxxx escapes decoded).</summary>
        Private Shared Function Records(bytes As Byte()) As List(Of Rec)
            Dim text As String
            Try
                ' Text is decoded as UTF-8 and, failing that, as Latin-1; the $DWGCODEPAGE header
                ' variable, which AutoCAD uses to decode older DXF files, is never consulted.
                text = New System.Text.UTF8Encoding(False, True).GetString(bytes)
            Catch ex As System.Text.DecoderFallbackException
                text = System.Text.Encoding.GetEncoding(28591).GetString(bytes)
            End Try
            ' Binary DXF is rejected here, although AutoCAD's own DXF input reads binary DXF files
            ' as well as ASCII ones.
            If text.StartsWith("AutoCAD Binary DXF") Then Throw New IO.InvalidDataException("Binary DXF is not supported; save the drawing as ASCII DXF.")
            Dim lines = text.TrimStart(ChrW(&HFEFF)).Replace(vbCr, "").Split(ChrW(10))
            Dim result As New List(Of Rec), cur As Rec = Nothing
            For k = 0 To lines.Length - 2 Step 2
                If lines(k).Trim = "" AndAlso k >= lines.Length - 3 Then Exit For
                Dim code As Integer
                If Not Integer.TryParse(lines(k).Trim, code) Then Throw New IO.InvalidDataException("DXF: group code expected in line " & (k + 1).ToString)
                Dim value = lines(k + 1)
                If value.Contains("\U+") Then value = System.Text.RegularExpressions.Regex.Replace(value, "\\U\+([0-9A-Fa-f]{4})", Function(m) ChrW(Convert.ToInt32(m.Groups(1).Value, 16)).ToString)
                If code = 0 Then
                    cur = New Rec With {.Type = value.Trim.ToUpperInvariant}
                    result.Add(cur)
                ElseIf cur IsNot Nothing AndAlso code <> 999 Then
                    cur.Groups.Add(New DxfPair(code, value))
                End If
            Next
            Return result
        End Function

        Private Sub Parse(recs As List(Of Rec))
            For Each t In db.Tables
                t.Records.Clear() : t.HandleValue = 0
            Next
            db.NamedDict = Nothing : db.NextHandle = 1
            Dim section = "", table As SymbolTable = Nothing, block As BlockTableRecord = Nothing
            Dim ents As New List(Of Rec)
            For Each rec In recs
                Select Case rec.Type
                    Case "SECTION"
                        section = First(rec, 2, "").Trim.ToUpperInvariant
                        If section = "HEADER" Then
                            ' Only $LUPREC is taken from the HEADER section; every other header
                            ' variable is ignored, whereas AutoCAD loads all of them into the
                            ' database.
                            Dim k = rec.Groups.FindIndex(Function(p) p.Code = 9 AndAlso p.Value.Trim.ToUpperInvariant = "$LUPREC")
                            If k >= 0 AndAlso k + 1 < rec.Groups.Count Then db.LuprecValue = CInt(DBObject.Num(rec.Groups(k + 1).Value))
                        End If
                        Continue For
                    Case "ENDSEC"
                        If section = "ENTITIES" Then AddEntities(ents, Nothing)
                        section = "" : ents.Clear()
                        Continue For
                    Case "EOF"
                        Exit For
                End Select
                Select Case section
                    Case "TABLES"
                        If rec.Type = "TABLE" Then
                            table = TableOf(First(rec, 2, ""))
                            If table IsNot Nothing Then Fill(table, rec)
                        ElseIf rec.Type = "ENDTAB" Then
                            table = Nothing
                        ElseIf table IsNot Nothing Then
                            Dim r As SymbolTableRecord
                            Select Case rec.Type
                                Case "BLOCK_RECORD" : r = New BlockTableRecord
                                Case "LAYER" : r = New LayerTableRecord
                                Case "LTYPE" : r = New LinetypeTableRecord
                                Case "STYLE" : r = New TextStyleTableRecord
                                Case "DIMSTYLE" : r = New DimStyleTableRecord
                                Case "APPID" : r = New RegAppTableRecord
                                Case "UCS" : r = New UcsTableRecord
                                Case "VIEW" : r = New ViewTableRecord
                                Case Else : Continue For
                            End Select
                            Fill(r, rec)
                            r.Name = First(rec, 2, "") : r.Owner = table
                            table.Records.Add(r) : all.Add(r)
                        End If
                    Case "BLOCKS"
                        If rec.Type = "BLOCK" Then
                            Dim name = First(rec, 2, First(rec, 3, ""))
                            block = CType(db.Blocks.Find(name), BlockTableRecord)
                            If block Is Nothing Then
                                block = New BlockTableRecord With {.Name = name, .Dxf = "BLOCK_RECORD", .Owner = db.Blocks}
                                all.Add(block) : db.Blocks.Records.Add(block)
                            End If
                            block.Flags = CInt(DBObject.Num(First(rec, 70, "0")))
                            block.Origin = New Geometry.Point3d(DBObject.Num(First(rec, 10, "0")), DBObject.Num(First(rec, 20, "0")), DBObject.Num(First(rec, 30, "0")))
                            ents.Clear()
                        ElseIf rec.Type = "ENDBLK" Then
                            If block IsNot Nothing Then AddEntities(ents, block)
                            block = Nothing : ents.Clear()
                        Else
                            ents.Add(rec)
                        End If
                    Case "ENTITIES"
                        ents.Add(rec)
                    Case "OBJECTS"
                        Dim o As DBObject
                        Select Case rec.Type
                            Case "DICTIONARY", "ACDBDICTIONARYWDFLT"
                                Dim d As New DBDictionary
                                Dim list As New List(Of KeyValuePair(Of String, Long))
                                For k = 0 To rec.Groups.Count - 2
                                    If rec.Groups(k).Code = 3 AndAlso (rec.Groups(k + 1).Code = 350 OrElse rec.Groups(k + 1).Code = 360) Then
                                        list.Add(New KeyValuePair(Of String, Long)(rec.Groups(k).Value, ParseHandle(rec.Groups(k + 1).Value)))
                                    End If
                                Next
                                entriesOf(d) = list
                                If db.NamedDict Is Nothing Then db.NamedDict = d
                                o = d
                            Case "LAYOUT" : o = New Layout
                            ' Object types other than dictionaries and layouts become plain
                            ' DBObject instances, while AutoCAD gives them their own classes, such
                            ' as Xrecord or Group.
                            Case Else : o = New DBObject
                        End Select
                        Fill(o, rec)
                        all.Add(o)
                End Select
            Next
        End Sub

        Private Shared Function First(rec As Rec, code As Integer, def As String) As String
            For Each p In rec.Groups
                If p.Code = code Then Return p.Value
            Next
            Return def
        End Function

        Private Function TableOf(name As String) As SymbolTable
            Select Case name.Trim.ToUpperInvariant
                Case "BLOCK_RECORD" : Return db.Blocks
                Case "LAYER" : Return db.Layers
                Case "LTYPE" : Return db.Linetypes
                Case "STYLE" : Return db.Styles
                Case "DIMSTYLE" : Return db.DimStyles
                Case "APPID" : Return db.RegApps
                Case "UCS" : Return db.Ucss
                Case "VIEW" : Return db.Views
            End Select
            ' Any other table name, such as VPORT, gives Nothing, so the records of that table are
            ' skipped; an AutoCAD database also keeps a viewport table.
            Return Nothing
        End Function

        ''' <summary>Copies a record's groups into an object: handle (5, or 105 for DIMSTYLE), xdata (from the first 1001),
        ''' the extension dictionary of a {ACAD_XDICTIONARY group; other 102 groups are left out.</summary>
        Private Sub Fill(o As DBObject, rec As Rec)
            If o.Dxf = "" Then o.Dxf = rec.Type
            Dim inBrace = False, inXdict = False
            For Each p In rec.Groups
                If p.Code >= 1000 Then
                    o.XD.Add(p)
                ElseIf p.Code = 102 Then
                    inBrace = p.Value.StartsWith("{")
                    inXdict = p.Value.StartsWith("{ACAD_XDICTIONARY")
                ElseIf inBrace Then
                    If inXdict AndAlso p.Code = 360 Then xdictOf(o) = ParseHandle(p.Value)
                Else
                    If (p.Code = 5 OrElse (p.Code = 105 AndAlso rec.Type = "DIMSTYLE")) AndAlso o.HandleValue = 0 Then o.HandleValue = ParseHandle(p.Value)
                    o.G.Add(p)
                End If
            Next
            o.Db = db
        End Sub

        ''' <summary>Makes the entities of a block definition or of the ENTITIES section (owner Nothing: found later),
        ''' attaching the ATTRIBs that follow an INSERT and the VERTEXes that follow a POLYLINE.</summary>
        Private Sub AddEntities(recs As List(Of Rec), owner As BlockTableRecord)
            Dim k = 0
            While k < recs.Count
                Dim rec = recs(k)
                k += 1
                If rec.Type = "SEQEND" OrElse rec.Type = "VERTEX" OrElse rec.Type = "ATTRIB" Then Continue While
                Dim ent = MakeEntity(rec)
                While k < recs.Count AndAlso (recs(k).Type = "ATTRIB" OrElse recs(k).Type = "VERTEX")
                    Dim part = If(recs(k).Type = "ATTRIB", MakeEntity(recs(k)), New DBObject)
                    If part.Dxf = "" Then Fill(part, recs(k)) : all.Add(part)
                    part.Owner = ent
                    If TypeOf ent Is BlockReference AndAlso TypeOf part Is AttributeReference Then CType(ent, BlockReference).Attributes.Add(CType(part, AttributeReference))
                    If TypeOf ent Is Polyline2d AndAlso part.Dxf = "VERTEX" Then CType(ent, Polyline2d).Vertices.Add(part)
                    k += 1
                End While
                If k < recs.Count AndAlso recs(k).Type = "SEQEND" AndAlso (rec.Type = "INSERT" OrElse rec.Type = "POLYLINE") Then k += 1
                If owner Is Nothing Then
                    pending.Add(ent)
                Else
                    ent.Owner = owner : owner.Entities.Add(ent)
                End If
            End While
        End Sub

        Private Function MakeEntity(rec As Rec) As Entity
            Dim e As Entity
            Select Case rec.Type
                Case "LINE" : e = New Line
                Case "ARC" : e = New Arc
                Case "CIRCLE" : e = New Circle
                Case "ELLIPSE" : e = New Ellipse
                Case "SPLINE" : e = New Spline
                Case "LWPOLYLINE" : e = New Polyline
                Case "POLYLINE"
                    Dim f = CInt(DBObject.Num(First(rec, 70, "0")))
                    e = If((f And 8) <> 0, New Polyline3d, If((f And 80) <> 0, New Entity, CType(New Polyline2d, Entity)))
                Case "TEXT" : e = New DBText
                Case "MTEXT" : e = New MText
                Case "ATTDEF" : e = New AttributeDefinition
                Case "ATTRIB" : e = New AttributeReference
                Case "INSERT"
                    Dim grid = rec.Groups.Any(Function(p) p.Code = 100 AndAlso p.Value.Trim = "AcDbMInsertBlock" OrElse (p.Code = 70 OrElse p.Code = 71) AndAlso DBObject.Num(p.Value) > 1)
                    e = If(grid, New MInsertBlock, New BlockReference)
                Case "ACAD_TABLE" : e = New Table
                Case "HATCH" : e = New Hatch
                Case "POINT" : e = New DBPoint
                Case "SOLID" : e = New Solid
                Case "3DFACE" : e = New Face
                Case "VIEWPORT" : e = New Viewport
                Case "MULTILEADER" : e = New MLeader
                Case "ARC_DIMENSION" : e = New ArcDimension
                Case "LARGE_RADIAL_DIMENSION" : e = New RadialDimensionLarge
                Case "DIMENSION"
                    Select Case CInt(DBObject.Num(First(rec, 70, "0"))) And 7
                        Case 1 : e = New AlignedDimension
                        Case 2 : e = New LineAngularDimension2
                        Case 3 : e = New DiametricDimension
                        Case 4 : e = New RadialDimension
                        Case 5 : e = New Point3AngularDimension
                        Case 6 : e = New OrdinateDimension
                        Case Else : e = New RotatedDimension
                    End Select
                ' Entity types missing from this list, such as LEADER, XLINE, RAY or REGION,
                ' become plain Entity objects that keep only their DXF name, while AutoCAD creates
                ' its own class for each of them.
                Case Else : e = New Entity
            End Select
            Fill(e, rec)
            all.Add(e)
            Return e
        End Function

        ''' <summary>Gives handles, links references, layouts and owners, and adds the defaults.</summary>
        Private Sub Finish()
            Dim objs = all.Concat(db.Tables).ToList
            For Each o In objs
                If o.HandleValue <> 0 AndAlso Not byHandle.ContainsKey(o.HandleValue) Then byHandle(o.HandleValue) = o Else o.HandleValue = 0
            Next
            db.NextHandle = If(byHandle.Count = 0, 1, byHandle.Keys.Max + 1)
            For Each o In objs
                db.Register(o)
            Next
            Dim find = Function(h As Long) If(byHandle.ContainsKey(h), byHandle(h), Nothing)
            For Each kv In entriesOf
                For Each en In kv.Value
                    Dim target = find(en.Value)
                    If target IsNot Nothing Then kv.Key.Entries.Add(New KeyValuePair(Of String, DBObject)(en.Key, target))
                Next
            Next
            For Each kv In xdictOf
                kv.Key.XDict = TryCast(find(kv.Value), DBDictionary)
            Next
            For Each o In all
                If o.Owner Is Nothing AndAlso Not TypeOf o Is Entity Then o.Owner = find(ParseHandle(o.GS(330, "0")))
                Dim br = TryCast(o, BlockReference)
                If br IsNot Nothing Then
                    ' a reference of a block that the file does not define gets an empty definition
                    br.Btr = TryCast(db.Blocks.Find(br.GS(2, "")), BlockTableRecord)
                    If br.Btr Is Nothing AndAlso br.GS(2, "") <> "" Then br.Btr = db.Blocks.AddNew(Of BlockTableRecord)("BLOCK_RECORD", br.GS(2))
                End If
                Dim lo = TryCast(o, Layout)
                If lo IsNot Nothing Then
                    Dim k = lo.G.FindIndex(Function(p) p.Code = 100 AndAlso p.Value.Trim = "AcDbLayout")
                    Dim h = If(k < 0, Nothing, lo.G.Skip(k).Where(Function(p) p.Code = 330).Select(Function(p) p.Value).FirstOrDefault)
                    Dim r = TryCast(find(ParseHandle(h)), BlockTableRecord)
                    If r IsNot Nothing Then lo.Btr = r : r.LayoutObj = lo
                End If
            Next
            For Each r As BlockTableRecord In db.Blocks.Records
                Dim lo = TryCast(find(ParseHandle(r.GS(340, "0"))), Layout)
                If r.LayoutObj Is Nothing AndAlso lo IsNot Nothing AndAlso lo.Btr Is Nothing Then lo.Btr = r : r.LayoutObj = lo
            Next
            db.EnsureDefaults(False)
            ' paper-space entities naming a layout that does not exist yet: *Paper_Space gets the first name, new records the others
            For Each e In pending
                Dim name = e.C(410)
                If e.C(67) Is Nothing OrElse DBObject.Num(e.C(67)) = 0 OrElse name Is Nothing OrElse FindLayout(name) IsNot Nothing Then Continue For
                Dim r = CType(db.Blocks.Find("*Paper_Space"), BlockTableRecord)
                If r.LayoutObj IsNot Nothing Then
                    Dim n = 0
                    While db.Blocks.Has("*Paper_Space" & n.ToString) : n += 1 : End While
                    r = db.Blocks.AddNew(Of BlockTableRecord)("BLOCK_RECORD", "*Paper_Space" & n.ToString)
                End If
                db.AddLayout(r, name)
            Next
            db.EnsureDefaults(True)
            For Each e In pending
                Dim r = TryCast(find(ParseHandle(e.GS(330, "0"))), BlockTableRecord)
                If r Is Nothing AndAlso e.C(67) IsNot Nothing AndAlso DBObject.Num(e.C(67)) <> 0 Then
                    Dim lo = If(e.C(410) Is Nothing, Nothing, FindLayout(e.C(410)))
                    r = If(lo IsNot Nothing, lo.Btr, CType(db.Blocks.Find("*Paper_Space"), BlockTableRecord))
                End If
                If r Is Nothing Then r = db.ModelSpace
                e.Owner = r : r.Entities.Add(e)
            Next
        End Sub

        Private Function FindLayout(name As String) As Layout
            Dim d = TryCast(db.NamedDict.Find("ACAD_LAYOUT"), DBDictionary)
            Return d.Entries.Select(Function(e) TryCast(e.Value, Layout)).FirstOrDefault(Function(l) l IsNot Nothing AndAlso l.Btr IsNot Nothing AndAlso l.LayoutName.Equals(name, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

End Namespace
