Imports TORTERIO.CBox
Imports TORTERIO.TORTERIOTools

''' <summary>
''' The checks on the CBoxBase_EntityList pipeline: one run per check on a small drawing, then the
''' selection rules they share and one harmless mistake each.
''' </summary>
Public Class Tests_EntityList

    ''' <summary>Runs the check behind the licence and returns its result.</summary>
    Private Shared Function Run(check As CBoxBase_EntityList, doc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean
        TestDrawing.Reset()
        ' The checks need the licence; without it a run ends with "Module not activated".
        Grant(check)
        Return check.executeFunction(doc)
    End Function

    ''' <summary>Asserts that the last run found nothing and wrote no table.</summary>
    Private Shared Sub AssertNothingFound()
        ' A run that finds nothing still writes an element, but without results.
        Assert.False(WriteDoc.Elements.Last().HasResults)
        Assert.Null(LastTable())
    End Sub

    Private Shared Function Block(name As String, ParamArray ents As String()) As String
        ' Builds a BLOCK record with base point 0,0,0, the name in groups 2 and 3, the given
        ' entities and ENDBLK.
        Return "0|BLOCK|8|0|2|" & name & "|70|0|10|0|20|0|30|0|3|" & name & "|" & String.Join("|", ents) & "|0|ENDBLK|8|0"
    End Function

    Private Shared Function WithBlocks(blocks As String, ents As String) As String
        ' Wraps the block records and the model-space entities in their DXF sections.
        Return Dxf("0|SECTION|2|BLOCKS", blocks, "0|ENDSEC|0|SECTION|2|ENTITIES", ents, "0|ENDSEC")
    End Function

    ' ---- one run per check ----

    <Fact>
    Public Sub CheckByArea_ListsClosedCurvesAndHatchesByArea()
        ' Areas: handle 10 is a closed 2 x 2 square (4) and 11 a closed 40 x 50 rectangle (2000);
        ' 12 is open; 13 has two vertices with bulge 1 each, which close into a circle of diameter
        ' 2; 14 is a LINE; 15 and 16 are circles of radius 10 and 20; 17 is a 3 x 3 hatch.
        Dim doc = Open(Dxf("0|LWPOLYLINE|5|10|8|A|90|4|70|1|10|0|20|0|10|2|20|0|10|2|20|2|10|0|20|2",
                           "0|LWPOLYLINE|5|11|8|A|90|4|70|1|10|0|20|0|10|40|20|0|10|40|20|50|10|0|20|50",
                           "0|LWPOLYLINE|5|12|8|A|90|3|70|0|10|0|20|0|10|2|20|0|10|2|20|2",
                           "0|LWPOLYLINE|5|13|8|A|90|2|70|1|10|0|20|0|42|1|10|2|20|0|42|1",
                           "0|LINE|5|14|8|A|10|0|20|0|11|5|21|0",
                           "0|CIRCLE|5|15|8|A|10|0|20|0|40|10", "0|CIRCLE|5|16|8|A|10|0|20|0|40|20",
                           "0|HATCH|5|17|8|A|10|0|20|0|30|0|2|SOLID|70|1|71|0|91|1|92|2|72|0|73|1|93|4|10|0|20|0|10|3|20|0|10|3|20|3|10|0|20|3|97|0|75|0|76|1|98|0"))
        ' Inside 3..1000: the 2 x 2 square, the bulged circle of area pi, the circle of radius 10.
        Dim check As New AcScriptObjects_CheckByArea With {.ReportGroupBy = "Object", .AreaMIN = 3}
        ' Hatches are not in the default type filter, so the hatch of area 9 stays out even though
        ' it lies inside.
        Assert.True(Run(check, doc))
        ' Rows give the count per type and the first handle of the group, so polylines 10 and 13
        ' give 2 and 10.
        Assert.Equal({"CIRCLE|1|15", "LWPOLYLINE|2|10"}, Rows("Objecttype", "Count", "Handle"))
        ' Outside 3..1000 leaves the rectangle of 2000 and the radius-20 circle (about 1257); no
        ' area lies below 3.
        check.AreaFilterInsideMinMax = False
        Assert.True(Run(check, doc))
        Assert.Equal({"CIRCLE|1|16", "LWPOLYLINE|1|11"}, Rows("Objecttype", "Count", "Handle"))
        ' The same instance, now on hatches (area 9).
        check.AreaFilterInsideMinMax = True
        check.ObjectTypeFilter = "HATCH"
        ' The range 8..10 holds the hatch area 9.
        check.AreaMIN = 8 : check.AreaMAX = 10
        Assert.True(Run(check, doc))
        Assert.Equal({"HATCH|1|17"}, Rows("Objecttype", "Count", "Handle"))
        ' Mistake: limits swapped, nothing lies inside.
        check.AreaMIN = 10 : check.AreaMAX = 8
        Assert.True(Run(check, doc))
        ' The run passes and finds nothing.
        AssertNothingFound()
    End Sub

    <Fact>
    Public Sub CheckModelspaceExtents_ListsModelSpaceEntitiesBeyondLimits()
        ' Handle 21 sits far out at x 20000 and 23 at z 100000; 24 is in paper space, and 25 is an
        ' XLINE without extents.
        Dim doc = Open(Dxf("0|LINE|5|20|8|0|10|0|20|0|11|100|21|100", "0|CIRCLE|5|21|8|0|10|20000|20|0|40|10",
                           "0|LINE|5|22|8|0|10|9000|20|0|11|10000|21|0", "0|TEXT|5|23|8|0|10|0|20|0|30|100000|40|2|1|T",
                           "0|CIRCLE|5|24|8|0|67|1|410|Layout1|10|50000|20|0|40|1",
                           "0|XLINE|5|25|8|0|10|0|20|0|30|0|11|1|21|0|31|0"))
        Dim check As New AcScriptObjects_DWGSTRUCTURE_CheckModelspaceExtents With {.ReportGroupBy = "Object", .ModelspaceOnly = False}
        ' Only 21 and 23 are listed; the paper-space circle stays out even with ModelspaceOnly
        ' off.
        Assert.True(Run(check, doc))
        Assert.Equal({"CIRCLE|1|21", "TEXT|1|23"}, Rows("Objecttype", "Count", "Handle"))
        ' Mistake: XMIN above XMAX puts every entity with extents outside.
        check.XMIN = 100 : check.XMAX = -100 : check.ReportGroupBy = "summary"
        Assert.True(Run(check, doc))
        ' The summary row counts the four model-space entities with extents, handles 20 to 23.
        Assert.Equal({"4"}, Rows("Count"))
        Assert.Empty(TORTERIOMessaging.Messages)
    End Sub

    <Fact>
    Public Sub ThreeDItems_ListsEntitiesOffZeroPlane()
        ' 31 ends at z 5 and 32 has its center at z 2; 34 at z 0.0000005 is close enough to 0 to
        ' count as flat.
        Dim doc = Open(Dxf("0|LINE|5|30|8|0|10|0|20|0|30|0|11|10|21|0|31|0", "0|LINE|5|31|8|0|10|0|20|0|30|0|11|10|21|0|31|5",
                           "0|CIRCLE|5|32|8|0|10|0|20|0|30|2|40|1", "0|TEXT|5|33|8|0|10|0|20|0|30|0|40|1|1|T",
                           "0|CIRCLE|5|34|8|0|10|0|20|0|30|0.0000005|40|1"))
        Dim check As New AcScriptObjects_3DItems With {.ReportGroupBy = "Object"}
        Assert.True(Run(check, doc))
        Assert.Equal({"CIRCLE|1|32", "LINE|1|31"}, Rows("Objecttype", "Count", "Handle"))
        ' Mistake: a layer filter that names no layer finds nothing.
        check.LayerFilter = "NOSUCH"
        Assert.True(Run(check, doc))
        AssertNothingFound()
    End Sub

    <Fact>
    Public Sub ThreeDInsideBlockdefs_ListsBlocksWithGeometryOffZeroPlane()
        ' Only RAISED has geometry off the plane; TINY's z of 0.0000005 counts as flat, and the
        ' raised circle in model space is not examined.
        Dim doc = Open(WithBlocks(Block("FLAT", "0|LINE|8|0|10|0|20|0|30|0|11|10|21|0|31|0") & "|" &
                                  Block("RAISED", "0|CIRCLE|8|0|10|0|20|0|30|5|40|1") & "|" &
                                  Block("TINY", "0|CIRCLE|8|0|10|0|20|0|30|0.0000005|40|1"),
                                  "0|CIRCLE|8|0|10|0|20|0|30|7|40|1"))
        Dim check As New AcScriptObjects_3DInsideBlockdefs With {.ReportGroupBy = "Object"}
        Assert.True(Run(check, doc))
        ' Each row names the block as "BLOCKDEF" followed by its name.
        Assert.Equal({"BLOCKDEF RAISED|1"}, Rows("Objecttype", "Count"))
        ' Mistake: screenshots asked for, but a block definition has no picture on screen.
        check.ReportScreenshot = True
        Assert.True(Run(check, doc))
        ' The Screenshot column is there but stays empty.
        Assert.Equal({"BLOCKDEF RAISED|1|"}, Rows("Objecttype", "Count", "Screenshot"))
        ' Mistake: no block definitions at all; model space itself is not a block to report.
        Assert.True(Run(check, Open(Dxf("0|CIRCLE|8|0|10|0|20|0|30|7|40|1"))))
        AssertNothingFound()
    End Sub

    <Fact>
    Public Sub BlockWithoutAttributes_ListsInsertsWithoutAttributes()
        ' Insert 40 of TAG carries an attribute (66 = 1 and an ATTRIB), 43 of TAG carries none, 41
        ' and 42 are plain inserts of BOX, and 45 is a minsert of BOX.
        Dim doc = Open(WithBlocks(Block("TAG", "0|ATTDEF|8|0|10|0|20|0|40|1|1||3|Tag?|2|NR|70|0") & "|" & Block("BOX", "0|LINE|8|0|10|0|20|0|11|1|21|1"),
                                  Dxf("0|INSERT|5|40|8|0|66|1|2|TAG|10|0|20|0", "0|ATTRIB|5|44|8|0|10|0|20|0|40|1|1|7|2|NR|70|0", "0|SEQEND|8|0",
                                      "0|INSERT|5|41|8|0|2|BOX|10|5|20|0", "0|INSERT|5|42|8|0|2|BOX|10|9|20|0", "0|INSERT|5|43|8|0|2|TAG|10|0|20|9",
                                      "0|INSERT|5|45|8|0|100|AcDbMInsertBlock|2|BOX|10|20|20|0|70|2|71|2|44|1|45|1")))
        Dim check As New AcScriptObjects_DWGSTRUCTURE_Block_wo_Attributes With {.ReportGroupBy = "Object"}
        Assert.True(Run(check, doc))
        ' Only 41, 42 and 43 are listed; the minsert 45 is not counted with BOX.
        Assert.Equal({"INSERT: BOX|2|41", "INSERT: TAG|1|43"}, Rows("Objecttype", "Count", "Handle"))
        ' Mistake: lower case and ';' between names still find the block.
        check.BlockNames = "box;nosuch"
        ' Names are split at ";" and compared case-blind, and the unknown name adds nothing.
        Assert.True(Run(check, doc))
        Assert.Equal({"INSERT: BOX|2|41"}, Rows("Objecttype", "Count", "Handle"))
    End Sub

    <Fact>
    Public Sub FindEED_CountsEntitiesWithXDataOfTheApplications()
        ' Entities 50 and 51 carry xdata of MYAPP and OTHER, and 52 has none.
        Dim doc = Open(Dxf("0|LINE|5|50|8|0|10|0|20|0|11|1|21|1|1001|MYAPP|1000|x", "0|LINE|5|51|8|0|10|0|20|0|11|1|21|1|1001|OTHER|1070|1",
                           "0|LINE|5|52|8|0|10|0|20|0|11|1|21|1"))
        Dim check As New AcScriptObjects_DWGSTRUCTURE_FindEED
        Assert.True(Run(check, doc))
        ' By default both applications count, so the row holds 2 with first handle 50.
        Assert.Equal({"2|50"}, Rows("Count", "Handle"))
        ' The same instance with another filter.
        check.EEDAppNameFilter = "X; MY*"
        Assert.True(Run(check, doc))
        ' "MY*" keeps MYAPP only, and "X" matches no application.
        Assert.Equal({"1|50"}, Rows("Count", "Handle"))
        ' Mistake: an empty filter means every application.
        check.EEDAppNameFilter = ""
        Assert.True(Run(check, doc))
        Assert.Equal({"2|50"}, Rows("Count", "Handle"))
    End Sub

    ''' <summary>
    ''' 60 and 61 are LINEs on layer 0, with 61 red; 62 is a LINE on 1; 63 a CIRCLE on 0; 64 a
    ''' closed and 65 an open LWPOLYLINE on 1; 66 a LINE on 0 in paper space.
    ''' </summary>
    Private Shared ReadOnly LispDrawing As String = Dxf(
        "0|LINE|5|60|8|0|10|0|20|0|11|1|21|1", "0|LINE|5|61|8|0|62|1|10|0|20|0|11|1|21|1", "0|LINE|5|62|8|1|10|0|20|0|11|1|21|1",
        "0|CIRCLE|5|63|8|0|10|0|20|0|40|1", "0|LWPOLYLINE|5|64|8|1|90|3|70|1|10|0|20|0|10|1|20|0|10|1|20|1",
        "0|LWPOLYLINE|5|65|8|1|90|2|70|0|10|0|20|0|10|1|20|0", "0|LINE|5|66|8|0|67|1|410|Layout1|10|0|20|0|11|1|21|1")

    <Fact>
    Public Sub LispSelection_ReportsEntitiesOfTheFilterInAllSpaces()
        Dim doc = Open(LispDrawing)
        Dim check As New AcScriptObjects_DWGSTRUCTURE_LispSelection With {.SSGetFilterStr = "(0 . ""LINE"")(8 . ""0"")", .ReportGroupBy = "Layer+Object+Entity"}
        Assert.True(Run(check, doc))
        ' The filter follows AutoCAD selection-filter syntax and selects every LINE on layer 0,
        ' the paper-space 66 included.
        Assert.Equal({"60", "61", "66"}, Rows("Handle"))
        ' Nothing selected: nothing written.
        check.SSGetFilterStr = "(0 . ""ARC"")"
        Assert.True(Run(check, doc))
        ' An empty selection still returns True but writes no element.
        Assert.Empty(WriteDoc.Elements)
    End Sub

    <Theory>
    <InlineData("(-4 . ""<OR"")(0 . ""CIRCLE"")(8 . ""1"")(-4 . ""OR>"")", "62,63,64,65")>
    <InlineData("(-4 . ""<NOT"")(0 . ""*LINE"")(-4 . ""NOT>"")", "63")>
    <InlineData("(-4 . ""<XOR"")(8 . ""1"")(0 . ""LWPOLYLINE"")(-4 . ""XOR>"")", "62")>
    <InlineData("(0 . ""LWPOLYLINE"")(-4 . ""&"")(70 . 1)", "64")>
    <InlineData("(62 . 1)", "61")>
    <InlineData("(0 . ""~LINE"")(8 . ""#"")", "63,64,65")>
    Public Sub LispSelection_FilterOperatorsAndWildcards(filter As String, expected As String)
        Dim doc = Open(LispDrawing)
        Dim check As New AcScriptObjects_DWGSTRUCTURE_LispSelection With {.SSGetFilterStr = filter, .ReportGroupBy = "Layer+Object+Entity"}
        Assert.True(Run(check, doc))
        ' NOT "*LINE" leaves the circle, since LINE and LWPOLYLINE both match the pattern. XOR
        ' keeps entities that meet exactly one test, so the polylines on 1 drop out. "&" tests
        ' bits of group 70, which gives the closed 64. "~" negates, and "#" is one digit, matching
        ' layers 0 and 1. The handles are sorted so the order of the selection does not matter.
        Assert.Equal(expected, String.Join(",", Rows("Handle").OrderBy(Function(h) h)))
    End Sub

    <Theory>
    <InlineData("", "No filter defined")>
    <InlineData("(X . ""LINE"")", "Error creating selection set")>
    <InlineData("0 LINE", "Error creating selection set")>
    Public Sub LispSelection_EmptyOrMalformedFilterIsReported(filter As String, message As String)
        Dim doc = Open(LispDrawing)
        Dim check As New AcScriptObjects_DWGSTRUCTURE_LispSelection With {.SSGetFilterStr = filter}
        ' An empty or malformed filter makes the run return False.
        Assert.False(Run(check, doc))
        Assert.Contains(TORTERIOMessaging.Messages, Function(m) m.Contains(message))
        ' No element is written either.
        Assert.Empty(WriteDoc.Elements)
    End Sub

    <Fact>
    Public Sub EmptyTexts_ListsBlankTextsAndMTexts()
        ' 71 holds only spaces, 72 is empty, 73 holds only a font code and 74 is an empty text on
        ' layer X; 70 and 75 have text.
        Dim doc = Open(Dxf("0|TEXT|5|70|8|0|10|0|20|0|40|1|1|A", "0|TEXT|5|71|8|0|10|0|20|0|40|1|1|   ", "0|MTEXT|5|72|8|0|10|0|20|0|40|1|1|",
                           "0|MTEXT|5|73|8|0|10|0|20|0|40|1|1|{\fArial;}", "0|TEXT|5|74|8|X|10|0|20|0|40|1|1|", "0|MTEXT|5|75|8|0|10|0|20|0|40|1|1|Hi",
                           "0|LINE|5|76|8|0|10|0|20|0|11|1|21|1"))
        ' Mistake: the type filter is fixed to texts; another value is ignored.
        Dim check As New AcScriptObjects_EmptyTexts With {.ReportGroupBy = "Object+Layer", .ObjectTypeFilter = "LINE"}
        Assert.True(Run(check, doc))
        ' The MText with only a font code counts as blank, so MTEXT on 0 counts 2 from 72, and the
        ' LINE is not examined.
        Assert.Equal({"MTEXT|0|2|72", "TEXT|0|1|71", "TEXT|X|1|74"}, Rows("Objecttype", "Layer", "Count", "Handle"))
    End Sub

    <Fact>
    Public Sub DimensionOverwrite_ListsDimensionsWithReplacedText()
        ' Group 1 of a dimension holds its text override.
        Dim dimRecord = "0|DIMENSION|8|DIMS|2|*D1|10|10|20|0|11|5|21|1|70|32|13|0|23|0|14|10|24|0|"
        ' "" and "<> typ." keep the measured value, since "<>" stands for it, while "1250" and
        ' "see detail" replace it.
        Dim doc = Open(Dxf(dimRecord & "5|80|1|", dimRecord & "5|81|1|<> typ.", dimRecord & "5|82|1|1250", dimRecord & "5|83|1|see detail",
                           "0|TEXT|5|84|8|DIMS|10|0|20|0|40|1|1|1250"))
        ' Mistake: a layer filter in lower case still finds layer DIMS.
        Dim check As New AcScriptObjects_DimensionOverwrite With {.ReportGroupBy = "Object", .LayerFilter = "dims"}
        Assert.True(Run(check, doc))
        ' Two overridden dimensions with first handle 82; the TEXT reading 1250 is not a
        ' dimension.
        Assert.Equal({"DIMENSION|2|82"}, Rows("Objecttype", "Count", "Handle"))
    End Sub

    <Fact>
    Public Sub ElementsOnLayer_CountsObjectsPerLayer()
        Dim doc = Open(Dxf("0|LINE|5|90|8|A|10|0|20|0|11|1|21|1", "0|LINE|5|91|8|A|10|0|20|0|11|1|21|1", "0|LINE|5|92|8|A|10|0|20|0|11|1|21|1",
                           "0|CIRCLE|5|93|8|B|10|0|20|0|40|1"))
        Dim check As New AcScriptObjects_ElementsOnLayer With {.ReportGroupBy = "Layer"}
        Assert.True(Run(check, doc))
        ' Three lines on A starting from 90, and one circle on B.
        Assert.Equal({"A|3|90", "B|1|93"}, Rows("Layer", "Count", "Handle"))
        ' Mistake: a layer that does not exist.
        check.LayerFilter = "C"
        Assert.True(Run(check, doc))
        AssertNothingFound()
    End Sub

    <Fact>
    Public Sub NotByLayer_ListsEntitiesWithOwnProperties()
        Dim doc = Open(Dxf("0|LINE|5|A0|8|A|10|0|20|0|11|1|21|1", "0|LINE|5|A1|8|A|62|1|10|0|20|0|11|1|21|1",
                           "0|LINE|5|A2|8|A|6|DASHED|10|0|20|0|11|1|21|1", "0|LINE|5|A3|8|A|370|50|10|0|20|0|11|1|21|1",
                           "0|LINE|5|A4|8|A|440|33554559|10|0|20|0|11|1|21|1"))
        ' With the default property choice, A1 to A4 are all counted, each setting one property of
        ' its own, while A0 keeps everything ByLayer.
        Dim check As New AcScriptObjects_NotByLayer
        Assert.True(Run(check, doc))
        Assert.Equal({"4|A1"}, Rows("Count", "Handle"))
        For Each pair In {"Color|A1", "Linetype|A2", "Lineweight|A3", "Transparency|A4"}
            check.PropertyCheck = pair.Split("|"c)(0)
            Assert.True(Run(check, doc))
            ' Each property on its own finds only the line that sets it.
            Assert.Equal({"1|" & pair.Split("|"c)(1)}, Rows("Count", "Handle"))
        Next
        ' Mistake: an unknown property name matches nothing.
        check.PropertyCheck = "Colour"
        Assert.True(Run(check, doc))
        AssertNothingFound()
    End Sub

    <Fact>
    Public Sub PaperSpaceElements_CountsEntitiesPerLayoutWithoutViewports()
        ' Layout1 holds a viewport and two texts, Layout2 a viewport and a circle, and B0 is in
        ' model space.
        Dim doc = Open(Dxf("0|LINE|5|B0|8|0|10|0|20|0|11|1|21|1",
                           "0|VIEWPORT|5|B1|8|0|67|1|410|Layout1|10|0|20|0|40|10|41|10|69|2",
                           "0|TEXT|5|B2|8|0|67|1|410|Layout1|10|0|20|0|40|1|1|A", "0|TEXT|5|B3|8|0|67|1|410|Layout1|10|0|20|5|40|1|1|B",
                           "0|VIEWPORT|5|B4|8|0|67|1|410|Layout2|10|0|20|0|40|10|41|10|69|2",
                           "0|CIRCLE|5|B5|8|0|67|1|410|Layout2|10|0|20|0|40|1"))
        Dim check As New AcScriptObjects_PaperSpaceElements
        Assert.True(Run(check, doc))
        ' Viewports are not counted, and B0 is not listed.
        Assert.Equal({"Layout1|2|B2", "Layout2|1|B5"}, Rows("Layout", "Count", "Handle"))
        ' Mistake: a drawing whose layouts hold only their viewports.
        Assert.True(Run(check, Open(Dxf("0|LINE|8|0|10|0|20|0|11|1|21|1", "0|VIEWPORT|8|0|67|1|410|Layout1|10|0|20|0|40|10|41|10|69|2"))))
        AssertNothingFound()
    End Sub

    ' ---- selection rules shared by the checks ----

    <Fact>
    Public Sub Selection_LayerAndTypeWildcardsAndModelSpaceOnly()
        ' C4 is on layer A1 again, but in paper space.
        Dim doc = Open(Dxf("0|LINE|5|C0|8|A1|10|0|20|0|11|1|21|1", "0|LWPOLYLINE|5|C1|8|A2|90|2|70|0|10|0|20|0|10|1|20|0",
                           "0|CIRCLE|5|C2|8|B|10|0|20|0|40|1", "0|LINE|5|C3|8|C|10|0|20|0|11|1|21|1",
                           "0|LINE|5|C4|8|A1|67|1|410|Layout1|10|0|20|0|11|1|21|1"))
        Dim check As New AcScriptObjects_ElementsOnLayer With {.ReportGroupBy = "Layer+Object+Entity"}
        ' Sets the three filters on the one instance, runs it and returns the row handles.
        Dim selected = Function(layers As String, types As String, modelOnly As Boolean)
                           check.LayerFilter = layers : check.ObjectTypeFilter = types : check.ModelspaceOnly = modelOnly
                           Assert.True(Run(check, doc))
                           Return String.Join(",", Rows("Handle"))
                       End Function
        Assert.Equal("C0,C1,C2,C3", selected("", "", True))
        ' A case-blind wildcard "a*" and the name "b" are joined by ";".
        Assert.Equal("C0,C1,C2", selected("a*;b", "", True))
        ' "*LINE" matches both LINE and LWPOLYLINE.
        Assert.Equal("C0,C1", selected("A*", "*LINE", True))
        ' Type names compare case-blind; with paper space included, C4 joins C0 in the A1/LINE
        ' group.
        Assert.Equal("C0,C4,C2,C3", selected("", "LINE;circle", False))
        ' Spaces around a filter are trimmed, so " * " selects everything.
        Assert.Equal("C0,C4,C1,C2,C3", selected(" * ", "*", False))
        ' A leading "~" excludes the layers that match the pattern.
        Assert.Equal("C2,C3", selected("~A*", "", True))
    End Sub

End Class
