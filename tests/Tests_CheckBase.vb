Imports System.ComponentModel
Imports System.Drawing
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports TORTERIO.CBox
Imports TORTERIO.CBoxToolsCAD

''' <summary>CheckBase's shared calls on a drawing, and the property grid's converters and editors.</summary>
Public Class Tests_CheckBase

    Private Shared ReadOnly Plan As String = Dxf(
        "0|SECTION|2|TABLES|0|TABLE|2|LAYER",
        "0|LAYER|2|0|70|0|62|7|6|Continuous", "0|LAYER|2|WALL|70|0|62|1|6|Continuous",
        "0|LAYER|2|Wall_2|70|0|62|2|6|Continuous", "0|LAYER|2|DOOR|70|0|62|3|6|Continuous",
        "0|ENDTAB|0|ENDSEC",
        "0|SECTION|2|BLOCKS|0|BLOCK|8|0|2|B|70|0|10|0|20|0|0|CIRCLE|8|0|10|0|20|0|40|1|0|ENDBLK|0|ENDSEC",
        "0|SECTION|2|ENTITIES",
        "0|LINE|8|WALL|10|0|20|0|11|10|21|4",
        "0|LWPOLYLINE|8|wall|90|2|70|0|10|0|20|0|10|5|20|0",
        "0|HATCH|8|Wall_2|2|SOLID|70|1|91|1|92|1|93|4|72|1|10|0|20|0|11|1|21|0|72|1|10|1|20|0|11|1|21|1|72|1|10|1|20|1|11|0|21|1|72|1|10|0|20|1|11|0|21|0|75|0|76|1|98|0",
        "0|INSERT|8|DOOR|2|B|10|20|20|0",
        "0|CIRCLE|8|0|10|0|20|0|40|2",
        "0|LINE|8|WALL|67|1|410|Sheet A|10|0|20|0|11|1|21|1",
        "0|ENDSEC")

    Private Shared Function Names(ents As IEnumerable(Of Entity)) As String
        Return String.Join(",", ents.Select(Function(e) e.GetType.Name & "@" & e.Layer))
    End Function

    <Fact>
    Public Sub ExploreNBL()
        Dim doc = Open(Dxf("0|SECTION|2|ENTITIES",
            "0|LINE|5|A1|8|0|10|0|20|0|11|1|21|0",
            "0|LINE|5|A2|8|0|62|1|6|DASHED|10|0|20|0|11|1|21|0",
            "0|LINE|5|A3|8|0|62|0|6|ByBlock|370|-2|440|33554534|10|0|20|0|11|1|21|0",
            "0|LINE|5|A4|8|0|370|25|347|E|440|16777216|10|0|20|0|11|1|21|0",
            "0|ENDSEC|0|SECTION|2|OBJECTS|0|DICTIONARY|5|C|3|ACAD_MATERIAL|350|D|0|DICTIONARY|5|D|330|C|3|Steel|350|E|0|MATERIAL|5|E|330|D|1|Steel|0|ENDSEC"))
        Using tr = doc.Database.TransactionManager.StartTransaction
            Dim ms As BlockTableRecord = tr.GetObject(TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpaceID(doc.Database), OpenMode.ForRead)
            For Each kv In CheckBase.GetElemenstsNotByLayer(tr, ms)
                Console.WriteLine("NBL " & kv.Key & ": " & String.Join(",", kv.Value.Select(Function(e) Hex(e.Handle.Value))))
            Next
            CBoxBase.LanguageCodeShort = "DE"
            Console.WriteLine("NBL DE " & String.Join(",", CheckBase.GetElemenstsNotByLayer(tr, ms).Keys))
        End Using
    End Sub

    <Fact>
    Public Sub Explore3D()
        Dim doc = Open(Dxf("0|SECTION|2|BLOCKS|0|BLOCK|8|0|2|RAISED|70|0|10|0|20|0|0|CIRCLE|8|0|10|0|20|0|30|5|40|1|0|ENDBLK|0|ENDSEC",
                           "0|SECTION|2|ENTITIES|0|INSERT|8|0|2|RAISED|10|0|20|0|0|ENDSEC"))
        Dim check As New AcScriptObjects_3DInsideBlockdefs With {.ReportScreenshot = True, .ReportHandleWithLink = True}
        Grant(check)
        Console.WriteLine("3D: " & check.executeFunction(doc) & " " & String.Join("|", TORTERIO.TORTERIOTools.TORTERIOMessaging.Messages))
        If WriteDoc.Elements.Count > 0 Then Console.WriteLine(String.Join("|", LastTable().Rows.Cast(Of DataRow).Select(Function(r) String.Join(";", r.ItemArray))))
    End Sub

    <Fact>
    Public Sub Explore()
        Dim doc = Open(Plan)
        Using tr = doc.Database.TransactionManager.StartTransaction
            Dim ms As BlockTableRecord = tr.GetObject(TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpaceID(doc.Database), OpenMode.ForRead)
            Console.WriteLine("FromLayer wall: " & Names(CheckBase.GetElementsFromLayer(tr, ms, "wall")))
            Console.WriteLine("Poly wall: " & Names(CheckBase.GetPolyFromLayer(tr, ms, "wall")))
            Console.WriteLine("Hatch wall*: " & Names(CheckBase.GetHatchFromLayer(tr, ms, "wall*")))
            Console.WriteLine("Blk door: " & Names(CheckBase.GetBlkFromLayer(tr, ms, "door")))
            Console.WriteLine("Blk b: " & Names(CheckBase.GetBlkByName(tr, ms, "b")))
            Console.WriteLine("lines: " & Names(CheckBase.GetElements(Of Line)(tr, ms)))
            Console.WriteLine("types: " & Names(CheckBase.GetElements(tr, ms, New List(Of Type) From {GetType(Curve)}, New List(Of String) From {"WALL"})))
            Console.WriteLine("types inv: " & Names(CheckBase.GetElements(tr, ms, New List(Of Type) From {GetType(Curve)}, New List(Of String) From {"WALL"}, False, True)))
            Console.WriteLine("layers: " & String.Join(",", CheckBase.LayersToList(tr, doc.Database)))
            Console.WriteLine("layers W*;D*: " & String.Join(",", CheckBase.LayersToList(tr, doc.Database, "W*;D*")))
            Console.WriteLine("layouts: " & String.Join(",", CheckBase.GetLayouts(tr, doc.Database).Select(Function(l) l.LayoutName)))
            Dim line = CheckBase.GetElementsFromLayer(tr, ms, "wall").First
            Dim bm = CheckBase.TakeScreenshot(doc, line)
            Console.WriteLine("shot: " & If(bm Is Nothing, "Nothing", bm.Size.ToString))
            Dim shots = CheckBase.TakeScreenshots(doc, CheckBase.GetElementsFromLayer(tr, ms, "wall"), New Size(200, 100), Color.Red)
            Console.WriteLine("shots: " & shots.Count & " " & shots.Values.First.Size.ToString & shots.Values.First.GetPixel(5, 5).ToString)
            Console.WriteLine("link: " & CheckBase.createHyperLink(tr, line.ObjectId))
            Console.WriteLine("link: " & CheckBase.createHyperLink(tr, line.ObjectId))
            Console.WriteLine("link layer: " & CheckBase.createHyperLink(tr, doc.Database.LayerTableId))
            tr.Commit()
        End Using
    End Sub

End Class
