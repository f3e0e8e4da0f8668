Imports TORTERIO.CBox
Imports TORTERIO.TORTERIOTools

''' <summary>Text and block checks: the two text searches, error blocks, block count check, title blocks, element types on layers.</summary>
Public Class Tests_Text

    ''' <summary>Model: TEXT, MTEXT with format codes, an insert with a "valve" attribute, TEXT "pump"; Layout1: TEXT "valve".</summary>
    Private Shared ReadOnly Texts As String = Dxf("0|TEXT|5|A1|8|0|10|0|20|0|40|1|1|Check valve 2",
                                                  "0|MTEXT|5|A2|8|0|10|0|20|5|40|1|1|{\fArial;VALVE} housing",
                                                  "0|INSERT|5|A3|8|0|66|1|2|TAG|10|0|20|10", "0|ATTRIB|8|0|10|0|20|10|40|1|1|valve|2|DESC", "0|SEQEND",
                                                  "0|TEXT|8|0|10|0|20|15|40|1|1|pump", "0|TEXT|8|0|67|1|410|Layout1|10|0|20|0|40|1|1|valve")

    ''' <summary>
    ''' This builds an INSERT record in the pipe-separated form that Dxf takes. atts holds tag/value
    ''' pairs, so an odd count makes atts(k + 1) go out of range. When attributes are given, code 66
    ''' = 1 marks that ATTRIBs follow, and a SEQEND closes them. For example, "DESC", "Door" adds
    ''' "|0|ATTRIB|…|1|Door|2|DESC".
    ''' </summary>
    Private Shared Function Insert(handle As String, layer As String, block As String, x As Double, y As Double, ParamArray atts As String()) As String
        Dim rec As String = "0|INSERT|5|" & handle & "|8|" & layer & If(atts.Length > 0, "|66|1", "") & "|2|" & block & "|10|" & x & "|20|" & y
        For k = 0 To atts.Length - 1 Step 2
            ' In an ATTRIB, DXF code 1 is the value and code 2 is the tag, so the pair's second
            ' item comes first.
            rec &= "|0|ATTRIB|8|0|10|0|20|0|40|1|1|" & atts(k + 1) & "|2|" & atts(k)
        Next
        Return rec & If(atts.Length > 0, "|0|SEQEND", "")
    End Function

    ''' <summary>
    ''' This is an LWPOLYLINE with 3 vertices (code 90), an L of (0,0), (5,0), (5,5). Code 70 holds
    ''' the flags: 1 is closed, and 129 = 128 + 1 adds linetype generation to closed.
    ''' </summary>
    Private Shared Function Pline(handle As String, layer As String, flags As Integer) As String
        Return "0|LWPOLYLINE|5|" & handle & "|8|" & layer & "|90|3|70|" & flags & "|10|0|20|0|10|5|20|0|10|5|20|5"
    End Function

    Private Shared Function HatchOf(handle As String, layer As String, pattern As String) As String
        ' In a HATCH, code 70 is the solid-fill flag, set to 1 only for the SOLID pattern. Codes
        ' 71 = 0 and 91 = 0 mean non-associative with no boundary paths.
        Return "0|HATCH|5|" & handle & "|8|" & layer & "|10|0|20|0|2|" & pattern & "|70|" & If(pattern = "SOLID", 1, 0) & "|71|0|91|0"
    End Function

    <Fact>
    Public Sub SearchInText2_CountsWildcardMatchesPerTypeWithScreenshotAndLinkOfFirst()
        Dim doc = Open(Texts)
        ' The surrounding asterisks make the pattern match any text containing "valve" in any
        ' case. That covers the model TEXT, the MTEXT once its format codes are stripped, and the
        ' attribute, but not "pump".
        Dim check As New AcScriptObjects_DWGSTRUCTURE_SearchInText2 With {.SearchText = "*VALVE*"}
        Grant(check)
        Assert.True(check.executeFunction(doc))
        ' The Layout1 TEXT "valve" is not counted, so Text stays at 1, meaning only model space is
        ' searched.
        Assert.Equal({"Text|1", "MText|1", "Attribute|1"}, Rows("Type", "Count"))
        Dim element = WriteDoc.Elements.Single()
        Assert.True(element.HasResults)
        ' The screenshot and link belong to the first match, the TEXT with handle A1.
        Assert.Equal("A1", element.ScreenshotText)
        ' The handle A1 is hexadecimal; &HA1 = 161 gives the suffix CBOXLINK_161.
        Assert.Equal("file://" & doc.Name & "#CBOXLINK_" & &HA1, element.Hyperlink)
        Assert.NotNull(element.Screenshot)
    End Sub

    <Theory>
    <InlineData("VALVE", "0|0|1")>
    <InlineData("valve housing", "0|1|0")>
    <InlineData("p?mp", "1|0|0")>
    <InlineData("xyz", "0|0|0")>
    Public Sub SearchInText2_MatchesWholeTextIgnoringCaseAndMTextFormatCodes(pattern As String, counts As String)
        Dim doc = Open(Texts)
        Dim check As New AcScriptObjects_DWGSTRUCTURE_SearchInText2 With {.SearchText = pattern, .ReportScreenshot = False}
        Grant(check)
        Assert.True(check.executeFunction(doc))
        Assert.Equal(counts, String.Join("|", Rows("Count")))
        ' An error is flagged exactly when at least one count is above zero.
        Assert.Equal(counts <> "0|0|0", WriteDoc.ContainsErrors)
    End Sub

    <Fact>
    Public Sub SearchInText_CountsModelTextsContainingTheTerm()
        Dim doc = Open(Texts)
        ' This older search matches texts that contain the term. It reports only Text and MText,
        ' so the attribute "valve" gets no row.
        Assert.True(New AcScriptObjects_DWGSTRUCTURE_SearchInText With {.SearchText = "valve"}.executeFunction(doc))
        Assert.Equal({"Text|1", "MText|1"}, Rows("Type", "Count"))
        Dim element = WriteDoc.Elements.Single()
        Assert.True(element.HasResults)
        Assert.Equal("A1", element.ScreenshotText)
        Assert.NotNull(element.Screenshot)

        ' Reset clears the buffer, so the second run leaves one element of its own.
        Reset()
        Assert.True(New AcScriptObjects_DWGSTRUCTURE_SearchInText With {.SearchText = "XYZ"}.executeFunction(doc))
        ' With no match, both rows are still written with a count of 0.
        Assert.Equal({"Text|0", "MText|0"}, Rows("Type", "Count"))
        Assert.False(WriteDoc.ContainsErrors)
    End Sub

    <Fact>
    Public Sub SearchInText_EmptySearchText_CancelsWithMessage()
        Dim doc = Open(Texts)
        Dim check2 As New AcScriptObjects_DWGSTRUCTURE_SearchInText2 With {.SearchText = ""}
        Grant(check2)
        Assert.False(check2.executeFunction(doc))
        Assert.False(New AcScriptObjects_DWGSTRUCTURE_SearchInText().executeFunction(doc))
        ' Each of the two search checks posts the cancel message once when its search text is
        ' empty.
        Assert.Equal(2, TORTERIOMessaging.Messages.Where(Function(m) m.Contains("No value for searchtext defined, function cancelled.")).Count)
        Assert.Empty(WriteDoc.Elements)
    End Sub

    <Fact>
    Public Sub ErrorBlock_ListsMarkersSortedByClassificationWithCoordinatesAndLinks()
        Dim doc = Open(Dxf(Insert("B1", "0", "ERR", 10, 20, "DESC", "Wall too thin", "CLASS", "B"),
                           Insert("B2", "0", "ERR", 5.5, 0, "DESC", "Door", "CLASS", "A"),
                           Insert("B3", "0", "ERR", 1, 2, "DESC", "Stair", "CLASS", "(defun c:x () 1)"),
                           Insert("B4", "0", "OTHER", 0, 0, "DESC", "Skip", "CLASS", "A")))
        ' "err" picks out the ERR inserts, so the name is compared without regard to case, and B4
        ' (block OTHER) is left out.
        Dim check As New AcScriptObjects_ErrorBlock With {.BlockName = "err", .AttDescription = "DESC", .AttClassification = "CLASS"}
        Grant(check)
        Assert.True(check.executeFunction(doc))
        ' Rows are sorted by classification, A before B. B3's classification is not kept as
        ' written: it is shown as MARKER and comes last. The coordinates are shown with 4
        ' decimals, X and Y separated by CR/LF.
        Assert.Equal({"Door|A|5.5000" & vbCrLf & "0.0000|B2", "Wall too thin|B|10.0000" & vbCrLf & "20.0000|B1", "Stair|MARKER|1.0000" & vbCrLf & "2.0000|B3"},
                     Rows("Description", "Classification", "Coords", "Handle"))
        Assert.All(LastTable().Rows.Cast(Of DataRow), Sub(r)
                                                           Assert.IsType(Of System.Drawing.Bitmap)(r("Screenshot"))
                                                           ' Each row's link ends in the decimal value of its
                                                           ' hex handle, for example B2 → 178.
                                                           Assert.EndsWith("#CBOXLINK_" & Convert.ToInt64(CStr(r("Handle")), 16), CStr(r("Lnk_Handle")))
                                                       End Sub)
        Assert.True(WriteDoc.ContainsErrors)
    End Sub

    <Fact>
    Public Sub ErrorBlock_EmptyBlockName_CancelsWithMessage()
        Dim doc = Open(Dxf(Insert("B1", "0", "ERR", 0, 0)))
        Dim check As New AcScriptObjects_ErrorBlock
        Grant(check)
        ' An ErrorBlock with no block name cancels, adds the Blockname-Filter message and buffers
        ' nothing.
        Assert.False(check.executeFunction(doc))
        Assert.Contains(TORTERIOMessaging.Messages, Function(m) m.Contains("No (valid) filter for 'Blockname-Filter' defined"))
        Assert.Empty(WriteDoc.Elements)
    End Sub

    <Fact>
    Public Sub BlockCheck_ComparesBlocksWithClosedPolylinesAndHatches()
        Dim Blocks = Dxf(Insert("B1", "RB", "Room", 0, 0), Insert("B2", "RB", "Room", 1, 0), Insert("B3", "RB", "Room", 2, 0), Insert("B4", "RB", "Other", 3, 0),
                         Pline("C1", "RP", 1), Pline("C2", "RP", 1), Pline("C3", "RP", 1), Pline("C4", "RP", 0), Pline("C5", "0", 1))
        Dim doc = Open(Blocks)
        ' Only Room inserts on RB count (B4, block Other, is skipped). Closed polylines on RP give
        ' 3, the open C4 is listed separately, and C5 on layer 0 is ignored. The open polyline is
        ' reported as an error.
        Assert.True(New AcScriptObjects_BlockCheck With {.BlockLayer = "RB", .BlockName = "Room", .PolyLayer = "RP"}.executeFunction(doc))
        Assert.Equal({"Block|RB|3", "Polyline|RP|3", "Polyline not closed|RP|1"}, Rows("Type", "Layer", "Count"))
        Assert.True(WriteDoc.ContainsErrors)

        ' Dxf apparently splits fields onto lines, so turning "70\n0" into "70\n1" closes C4, the
        ' only polyline with flags 0. The hatches D1–D4 lie on RP and D5 on RB.
        doc = Open(Dxf(Blocks.Replace("70" & vbLf & "0", "70" & vbLf & "1"), HatchOf("D1", "RP", "SOLID"), HatchOf("D2", "RP", "ANSI31"),
                       HatchOf("D3", "RP", "ANSI31"), HatchOf("D4", "RP", "ANSI31"), HatchOf("D5", "RB", "SOLID")))
        ' Without a BlockName, every insert on RB counts (4), and Both adds a Hatch row next to
        ' the polyline rows.
        Dim check As New AcScriptObjects_BlockCheck With {.BlockLayer = "RB", .PolyLayer = "RP", .ElementTyp = AcScriptObjects_BlockCheck.AreaTypes.Both}
        Assert.True(check.executeFunction(doc))
        Assert.Equal({"Block|RB|4", "Polyline|RP|4", "Polyline not closed|RP|0", "Hatch|RP|4"}, Rows("Type", "Layer", "Count"))
        ' With blocks, closed polylines and hatches all at 4 and none open, no error is flagged.
        Assert.False(WriteDoc.ContainsErrors)
    End Sub

    <Fact>
    Public Sub BlockCheck_AndPlankopfCheck_EmptyBlockLayer_CancelWithMessage()
        Dim doc = Open(Dxf(Insert("B1", "0", "ERR", 0, 0)))
        Assert.False(New AcScriptObjects_BlockCheck With {.BlockLayer = ""}.executeFunction(doc))
        Assert.False(New AcScriptObjects_DWGSTRUCTURE_PlankopfCheck With {.BlockLayer = ""}.executeFunction(doc))
        ' Both checks cancel on an empty BlockLayer with the same Blockname-Filter message.
        Assert.Equal(2, TORTERIOMessaging.Messages.Where(Function(m) m.Contains("No (valid) filter for 'Blockname-Filter' defined")).Count)
        Assert.Empty(WriteDoc.Elements)
    End Sub

    <Fact>
    Public Sub PlankopfCheck_ListsTitleBlocksPerLayoutOrPlaceholder()
        ' The Replace puts 67|1|410|LayoutN before the block-name code 2, which places B1 and B2
        ' on paper-space layouts. B4 sits on layer 0, outside the TB filter.
        Dim doc = Open(Dxf(Insert("B1", "TB", "TB_A1", 0, 0).Replace("|2|", "|67|1|410|Layout1|2|"),
                           Insert("B2", "TB", "TB_A1", 0, 0).Replace("|2|", "|67|1|410|Layout2|2|"),
                           Insert("B3", "TB", "TB_A1", 0, 0), Insert("B4", "0", "TB_A1", 0, 0)))
        Dim check As New AcScriptObjects_DWGSTRUCTURE_PlankopfCheck With {.BlockLayer = "TB"}
        Assert.True(check.executeFunction(doc))
        ' One row per title block, model space first and then the layouts in order.
        Assert.Equal({"TB_A1|Model", "TB_A1|Layout1", "TB_A1|Layout2"}, Rows("Blockname", "Layout"))
        Assert.False(WriteDoc.ContainsErrors)

        doc = Open(Dxf(Insert("B1", "0", "TB_A1", 0, 0)))
        ' BlockLayer is still "TB", so the only insert, on layer 0, is not found even though its
        ' name matches TB_A*.
        check.BlockName = "TB_A*"
        Assert.True(check.executeFunction(doc))
        ' When nothing is found, a single placeholder row with an empty Layout is written and
        ' counts as an error.
        Assert.Equal({"Kein Plankopf gefunden|"}, Rows("Blockname", "Layout"))
        Assert.True(WriteDoc.ContainsErrors)
    End Sub

    ''' <summary>WALL: closed, closed with linetype generation (70=129), open polyline, a line; HATCH: solid and pattern hatch.</summary>
    <Theory>
    <InlineData(CheckBase.ElementTypes.PolylineClosed, False, "WALL", False, "2|C1")>
    <InlineData(CheckBase.ElementTypes.PolylineOpen, False, "WALL", False, "1|C3")>
    <InlineData(CheckBase.ElementTypes.PolylineClosed, True, "WALL", False, "2|C3")>
    <InlineData(CheckBase.ElementTypes.HatchSolid, False, "HATCH", False, "1|D1")>
    <InlineData(CheckBase.ElementTypes.HatchSolid, True, "HATCH", False, "1|D2")>
    <InlineData(CheckBase.ElementTypes.Polyline, False, "", False, "4|C1")>
    <InlineData(CheckBase.ElementTypes.Polyline, False, "HATCH; WALL", True, "1|C5")>
    <InlineData(CheckBase.ElementTypes.Hatch, True, "HATCH", False, "")>
    Public Sub WrongElementOnLayer_ListsChosenKindOnChosenLayers(kind As CheckBase.ElementTypes, invertKind As Boolean, layers As String, invertLayer As Boolean, expected As String)
        Dim doc = Open(Dxf(Pline("C1", "WALL", 1), Pline("C2", "WALL", 129), Pline("C3", "WALL", 0), "0|LINE|5|C4|8|WALL|10|0|20|0|11|1|21|0",
                           Pline("C5", "0", 0), HatchOf("D1", "HATCH", "SOLID"), HatchOf("D2", "HATCH", "ANSI31"),
                           Pline("C6", "WALL", 1).Replace("|5|C6|", "|5|C6|67|1|410|Layout1|")))
        Dim check As New AcScriptObjects_WrongElementOnLayer With {.ElementTyp = kind, .InvertElementType = invertKind, .LayerFilter = layers, .InvertLayer = invertLayer}
        Assert.True(check.executeFunction(doc))
        ' When no element matches, no buffer entry is made at all, not a row with a count of 0.
        If expected = "" Then
            Assert.Empty(WriteDoc.Elements)
        Else
            Assert.Equal(expected, Rows("Count", "Handle").Single())
        End If
    End Sub

End Class
