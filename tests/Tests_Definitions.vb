Imports System.IO
Imports TORTERIO.CBox
Imports TORTERIO.TORTERIOTools

''' <summary>Definition, table and compare checks: names in tables and dictionaries, fonts, name
''' patterns, dynamic blocks, the template compare and the object counts.</summary>
Public Class Tests_Definitions

    ''' <summary>Layers 0, Defpoints, A-WALL (red), B-DOOR, TEMP; text styles txt.shx and arial.ttf;
    ''' blocks DOOR (2 inserts), WIN_1 (1, holding a DYN insert), Chair (0) and the dynamic DYN (1 insert
    ''' and 1 in WIN_1, 1 through its anonymous copy *U1); a layout "Plan A"; an MText with an Arial font code.</summary>
    Private Shared ReadOnly Drawing As String = Dxf(
        "0|SECTION|2|TABLES|0|TABLE|2|LAYER", "0|LAYER|5|10|2|0|62|7", "0|LAYER|5|11|2|Defpoints|62|7",
        "0|LAYER|5|12|2|A-WALL|62|1", "0|LAYER|5|13|2|B-DOOR|62|3", "0|LAYER|5|14|2|TEMP|62|2", "0|ENDTAB",
        "0|TABLE|2|STYLE|0|STYLE|2|Standard|3|txt.shx|0|STYLE|2|ARIAL|3|arial.ttf|0|ENDTAB",
        "0|TABLE|2|APPID|0|APPID|2|ACAD|0|APPID|2|MYAPP|0|ENDTAB",
        "0|TABLE|2|BLOCK_RECORD", "0|BLOCK_RECORD|5|35|102|{ACAD_XDICTIONARY|360|90|102|}|2|DYN",
        "0|BLOCK_RECORD|5|36|2|*U1|1001|AcDbBlockRepBTag|1070|1|1005|35", "0|ENDTAB|0|ENDSEC",
        "0|SECTION|2|BLOCKS", "0|BLOCK|2|DOOR|0|LINE|8|0|10|0|20|0|11|1|21|0|0|ENDBLK",
        "0|BLOCK|2|WIN_1|0|LINE|8|0|10|0|20|0|11|2|21|0|0|INSERT|8|0|2|DYN|10|1|20|1|0|ENDBLK", "0|BLOCK|2|Chair|0|CIRCLE|8|0|10|0|20|0|40|1|0|ENDBLK",
        "0|BLOCK|2|DYN|0|LINE|8|0|10|0|20|0|11|3|21|0|0|ENDBLK", "0|BLOCK|2|*U1|70|1|0|LINE|8|0|10|0|20|0|11|4|21|0|0|ENDBLK", "0|ENDSEC",
        "0|SECTION|2|ENTITIES", "0|INSERT|8|B-DOOR|2|DOOR|10|0|20|0", "0|INSERT|8|B-DOOR|2|DOOR|10|5|20|0",
        "0|INSERT|8|0|2|WIN_1|10|0|20|5", "0|INSERT|8|0|2|DYN|10|0|20|9", "0|INSERT|8|0|2|*U1|10|5|20|9",
        "0|LINE|8|A-WALL|10|0|20|0|11|5|21|0", "0|LINE|8|A-WALL|10|0|20|1|11|5|21|1", "0|LWPOLYLINE|8|TEMP|90|2|10|0|20|0|10|1|20|1",
        "0|LINE|8|0|67|1|410|Plan A|10|0|20|0|11|1|21|1", "0|MTEXT|8|0|10|0|20|0|40|1|1") & vbLf & "{\fArial|b0|i0|c0|p34;Hello}" & vbLf &
        Dxf("0|ENDSEC", "0|SECTION|2|OBJECTS|0|DICTIONARY|5|C|3|ACAD_GROUP|350|D", "0|DICTIONARY|5|D|3|DOORS|350|E|0|GROUP|5|E",
            "0|DICTIONARY|5|90|3|ACAD_ENHANCEDBLOCK|360|91|0|ACAD_EVALUATION_GRAPH|5|91|0|ENDSEC")

    <Theory>
    <InlineData("LAYER", "A*", "", "A-WALL")>
    <InlineData("layer", "", "B*", "A-WALL,TEMP")>
    <InlineData("BLOCKS", "", "", "*U1,Chair,DOOR,DYN,WIN_1")>
    <InlineData("REG-APPS", "", "", "MYAPP")>
    <InlineData("TEXTSTYLES", "", "STANDARD", "ARIAL")>
    <InlineData("LAYOUTS", "X; Plan*", "", "Plan A")>
    <InlineData("GROUPS", "", "", "DOORS")>
    Public Sub DwgDefinitionsList_ListsFilteredNamesOfTheChosenTable(table As String, include As String, exclude As String, expected As String)
        Dim doc = Open(Drawing)
        ' The table is picked by name, case-blind ("layer" works too), and the include and exclude
        ' filters follow the pattern rules tested below.
        Dim check As New AcScriptObjects_DWGSTRUCTURE_DwgDefinitionsList With {.SymbTableRecordName = table, .IncludeFilterStr = include, .ExcludeFilterStr = exclude}
        Grant(check)
        Assert.True(check.executeFunction(doc))
        ' From the data: layers 0 and Defpoints are not listed, ACAD is not among the apps, block
        ' names come sorted, and Standard is excluded case-blind by "STANDARD".
        Assert.Equal(expected, String.Join(",", Rows("Name")))
        ' A non-empty list is recorded as a finding.
        Assert.True(WriteDoc.ContainsErrors)
    End Sub

    ''' <summary>The pattern rules the checks share (isStringPartOfList): case-blind, wildcards as in
    ''' VB Like, exact names before patterns, entries split at ";" and ",".</summary>
    <Theory>
    <InlineData("a-wall", "A-WALL")>
    <InlineData("?-*", "A-WALL,B-DOOR")>
    <InlineData("[AT]*", "A-WALL,TEMP")>
    <InlineData("A-WALL; TEMP", "A-WALL,TEMP")>
    <InlineData("A-WALL,TEMP;x[1]", "A-WALL,TEMP,X[1]")>
    <InlineData("*[[]*", "X[1]")>
    <InlineData("Z*", "")>
    Public Sub Patterns_IncludeByEqualityOrWildcardFromSeparatedLists(include As String, expected As String)
        ' Four layers, one with brackets in its name, so that "[" can act both as a Like character
        ' class and as a literal character.
        Dim doc = Open(Dxf("0|SECTION|2|TABLES|0|TABLE|2|LAYER|0|LAYER|2|A-WALL|0|LAYER|2|B-DOOR|0|LAYER|2|TEMP|0|LAYER|2|X[1]|0|ENDTAB|0|ENDSEC"))
        Dim check As New AcScriptObjects_DWGSTRUCTURE_DwgDefinitionsList With {.SymbTableRecordName = "LAYER", .IncludeFilterStr = include}
        Grant(check)
        Assert.True(check.executeFunction(doc))
        ' "x[1]" equals X[1] case-blind and is taken as a name before any pattern; "*[[]*" escapes
        ' "[" as Like does; "[AT]*" is a character class that picks A-WALL and TEMP.
        Assert.Equal(expected, String.Join(",", Rows("Name")))
        ' The finding flag follows the list: it is set when any name matched and clear when none
        ' did.
        Assert.Equal(expected <> "", WriteDoc.ContainsErrors)
    End Sub

    <Fact>
    Public Sub FontList_ListsStyleFontsAndMTextFontCodes()
        Dim doc = Open(Drawing)
        ' Filter patterns are case-blind, so "TXT*" removes the txt.shx of Standard and leaves
        ' only arial.ttf.
        Dim check As New AcScriptObjects_DWGSTRUCTURE_FontList With {.ExcludeFilterStr = "SIMPLEX; TXT*"}
        Grant(check)
        Assert.True(check.executeFunction(doc))
        Assert.Equal({"arial.ttf|Textstyle"}, Rows("Name", "UsedIn"))
        ' The extended search also reads font codes inside MText content and adds the Arial code
        ' as an MText use.
        check.ExtendedSearch = True
        Assert.True(check.executeFunction(doc))
        Assert.Equal({"arial.ttf|Textstyle", "ARIAL|MText"}, Rows("Name", "UsedIn"))
    End Sub

    <Fact>
    Public Sub LayernamesNotMatching_ListsOtherLayersWithHandle()
        Dim doc = Open(Drawing)
        ' The allowed names mix ";" and ",", and "DefPoints" still allows Defpoints.
        Dim check As New AcScriptObjects_LayernamesNotMatching With {.LayerFilterAllowed = "0; DefPoints, A-*"}
        Grant(check)
        Assert.True(check.executeFunction(doc))
        ' Each disallowed layer is listed with the handle from its DXF group 5.
        Assert.Equal({"B-DOOR|13", "TEMP|14"}, Rows("Layername", "Handle"))
        Assert.True(WriteDoc.ContainsErrors)
    End Sub

    <Fact>
    Public Sub BlocknamesNotMatching_ListsOtherBlocksWithInsertCount()
        Dim doc = Open(Drawing)
        ' Allowed block patterns are case-blind: "door" allows DOOR and "WIN*" allows WIN_1.
        Dim check As New AcScriptObjects_BlocknamesNotMatching With {.LayerFilterAllowed = "door; WIN*"}
        Grant(check)
        Assert.True(check.executeFunction(doc))
        ' DYN counts 3 references: the direct insert, the one nested in WIN_1 and the one through
        ' *U1. Chair is listed with 0, and *U1 itself is not listed.
        Assert.Equal({"DYN|3", "Chair|0"}, Rows("Blockname", "Count"))
        Assert.True(WriteDoc.ContainsErrors)
    End Sub

    <Fact>
    Public Sub DynamicBlockExistence_CountsInsertsWithAnonymousCopies()
        Dim doc = Open(Drawing)
        Dim check As New AcScriptObjects_DynamicBlockExistence
        Grant(check)
        Assert.True(check.executeFunction(doc))
        ' Only DYN is reported as a dynamic block, with a count of 4.
        Assert.Equal({"DYN|4"}, Rows("Blockname", "Count"))
        ' "D*" allows DYN, so nothing is left to report.
        check.LayerFilterAllowed = "X; D*"
        Assert.True(check.executeFunction(doc))
        Assert.Empty(Rows("Blockname"))
        ' The run still writes a report element, but it has no results.
        Assert.False(WriteDoc.Elements.Last.HasResults)
    End Sub

    <Fact>
    Public Sub DwgStructureCompare01_ListsDifferencesToTemplate()
        Dim doc = Open(Drawing)
        ' The template is DXF text saved next to the drawing under a .dwg name.
        Dim template As String = Path.Combine(Path.GetDirectoryName(doc.Name), "template.dwg")
        File.WriteAllText(template, Dxf("0|SECTION|2|TABLES|0|TABLE|2|LAYER|0|LAYER|2|0|62|7|0|LAYER|2|A-WALL|62|2|0|LAYER|2|TEMP|62|2|0|ENDTAB|0|ENDSEC",
                                        "0|SECTION|2|BLOCKS|0|BLOCK|2|DOOR|0|LINE|8|0|10|0|20|0|11|1|21|0|0|CIRCLE|8|0|10|0|20|0|40|1|0|ENDBLK",
                                        "0|BLOCK|2|WIN_1|0|LINE|8|0|10|0|20|0|11|2|21|0|0|ENDBLK|0|ENDSEC|0|EOF"))
        ' Layer comparison must be switched on to get the LayerDef rows.
        Dim check As New AcScriptObjects_DwgStructureCompare01 With {.LayerDefCompare = True, .TemplateFullFileName = template}
        ' Any difference makes the run return False.
        Assert.False(check.executeFunction(doc))
        ' Rows name the drawing that holds the extra item: DOOR has an extra circle in the
        ' template, WIN_1 an extra insert in the drawing. A-WALL differs by color (62 is 1 here, 2
        ' in the template), marked in one slot of a comma list. TEMP is equal in both and not
        ' listed.
        Assert.Equal({"CurrentDWG|BlockDef|DYN|does not exist in template", "TemplateDWG|BlockDef|DOOR|Object not in CurrentDWG BlockDef: Circle,Layer:0",
                      "CurrentDWG|BlockDef|WIN_1|Object not in TemplateDWG BlockDef: BlockReference,Layer:0",
                      "CurrentDWG|BlockDef|Chair|does not exist in template",
                      "CurrentDWG|LayerDef|A-WALL|,,DIFF_Color,,,,,,", "CurrentDWG|LayerDef|B-DOOR|does not exist in template"},
                     Rows("Source", "Type", "Name", "Err"))
        ' Differences go to the report, not to messages.
        Assert.Empty(TORTERIOMessaging.Messages)
    End Sub

    <Fact>
    Public Sub ObjectList10_CountsPerTypeAndLayerFilterPair()
        Dim doc = Open(Drawing)
        ' Each type pattern pairs with its own layer filter; the third pair has no layer filter.
        Dim check As New AcScriptObjects_DWGSTRUCTURE_ObjectList10 With {.ObjectTypes01 = "*LINE*", .LayerNameFilter01 = "A*;TEMP",
                                                                            .ObjectTypes02 = "CIRCLE", .LayerNameFilter02 = "*", .ObjectTypes03 = "TEXT"}
        Assert.True(check.executeFunction(doc))
        ' "*LINE*" on A*;TEMP counts the two LINEs and the LWPOLYLINE, and the filter is shown
        ' with ","; CIRCLE gets a zero row because the only circle lies in a block definition; no
        ' TEXT row appears.
        Assert.Equal({"*LINE*|A*,TEMP|3", "CIRCLE|*|0"}, Rows("Type", "Layer", "Count"))
        check.ListObjectTypesDetailed = True
        check.ListLayernamesDetailed = True
        Assert.True(check.executeFunction(doc))
        ' In detailed mode the counts split by actual type and layer, while a zero row keeps its
        ' patterns.
        Assert.Equal({"LINE|A-WALL|2", "LWPOLYLINE|TEMP|1", "CIRCLE|*|0"}, Rows("Type", "Layer", "Count"))
    End Sub

    <Fact>
    Public Sub HarmlessMistakes_EndWithAMessageAndNoReportElement()
        Dim doc = Open(Drawing)
        Dim result As Boolean = True
        Dim list As New AcScriptObjects_DWGSTRUCTURE_DwgDefinitionsList
        Grant(list)
        ' With no table chosen, the message shows the empty choice in parentheses and the run
        ' returns False.
        Assert.Contains("No valid list-type selected ().", RunQuiet(list, doc, result))
        Assert.False(result)
        ' A filter of only spaces counts as no filter.
        Dim layers As New AcScriptObjects_LayernamesNotMatching With {.LayerFilterAllowed = " "}
        Grant(layers)
        Assert.False(layers.executeFunction(doc))
        Dim blocks As New AcScriptObjects_BlocknamesNotMatching
        Grant(blocks)
        ' The block filter is empty by default.
        Assert.False(blocks.executeFunction(doc))
        Dim compare As New AcScriptObjects_DwgStructureCompare01 With {.TemplateFullFileName = Path.Combine(Path.GetDirectoryName(doc.Name), "missing.dwg")}
        ' A missing template file ends the run.
        Assert.False(compare.executeFunction(doc))
        compare.TemplateFullFileName = doc.Name
        ' An existing file that is not a DWG ends it too.
        Assert.False(compare.executeFunction(doc))
        ' Filter problems come as info and template problems as errors, in the order of the runs.
        Assert.Equal({"[Info] No layerfilter defined", "[Info] No block-name filter defined",
                      "[Err] Value for 'Template Filename' not valid (file does not exist), function cancelled.",
                      "[Err] Value for 'Template Filename' not valid (not a dwg-file), function cancelled."}, TORTERIOMessaging.Messages)
        ' None of these runs writes a report element.
        Assert.Empty(WriteDoc.Elements)
    End Sub

End Class
