Imports System.IO
Imports TORTERIO.CBox
Imports TORTERIO.TORTERIOTools

''' <summary>The first checks of the build: object types, drawing info, group heading, entity list.</summary>
Public Class Tests_Build

    ''' <summary>
    ''' Three model-space entities on layers A and B; the fourth LINE carries group code 67 = 1,
    ''' which DXF uses for paper space, so model-space counts must leave it out.
    ''' </summary>
    Private Shared ReadOnly Lines As String = Dxf("0|LINE|8|A|10|0|20|0|11|5|21|0", "0|LINE|8|A|10|0|20|1|11|5|21|1",
                                                    "0|CIRCLE|8|B|10|0|20|0|40|2", "0|LINE|8|A|67|1|10|0|20|0|11|1|21|1")

    <Fact>
    Public Sub ObjectType_CountsModelSpaceEntitiesPerDxfType()
        Dim doc = Open(Lines)
        Assert.True(New AcScriptObjects_DWGSTRUCTURE_ObjectType().executeFunction(doc))
        ' Each row becomes "Type=Count", so LINE=2 shows that the paper-space LINE was not
        ' counted.
        Dim rows = LastTable().Rows.Cast(Of DataRow).Select(Function(r) r("Type") & "=" & r("Count")).ToArray()
        Assert.Equal({"CIRCLE=1", "LINE=2"}, rows)
        ' Listing the object types is recorded as a finding in the report, unlike the drawing info
        ' below.
        Assert.True(WriteDoc.ContainsErrors)
    End Sub

    <Fact>
    Public Sub DefaultInfo_ListsFileNameFolderAndSize()
        Dim doc = Open(Lines, "plan.dxf")
        Assert.True(New AcScriptObjects_DefaultInfo().executeFunction(doc))
        Dim values = LastTable().Rows.Cast(Of DataRow).ToDictionary(Function(r) CStr(r("Type")), Function(r) r("Content").ToString)
        Assert.Equal("plan.dxf", values("Name"))
        Assert.Equal(Path.GetDirectoryName(doc.Name), values("Path"))
        ' The size is the file length in KB rounded to two places, so 2560 bytes would give 2.5
        ' KB.
        Assert.Equal(CStr(Math.Round(New FileInfo(doc.Name).Length / 1024, 2)) & " KB", values("Size"))
        Assert.False(WriteDoc.ContainsErrors)
    End Sub

    <Fact>
    Public Sub ReportHeader_AddsGroupHeadingWithoutFinding()
        Open(Lines)
        Dim check As New AcScriptObjects_DWGSTRUCTURE_ReportHeader With {.ReportHeader = "Layers"}
        ' The heading needs no drawing, so the check runs with Nothing and writes a single
        ' group-header element.
        Assert.True(check.executeFunction(Nothing))
        Dim element = WriteDoc.Elements.Single()
        Assert.Equal(CheckResult.ReportResultType.GroupHeader, element.ResultType)
        Assert.Equal("Layers", element.Header)
        Assert.False(WriteDoc.ContainsErrors)
    End Sub

    <Fact>
    Public Sub EntityList_WithoutLicence_ReportsNotActivated()
        Dim doc = Open(Lines)
        Dim check As New AcScriptObjects_DWGSTRUCTURE_EntityList
        check.executeFunction(doc)
        ' Without Grant the check posts a "Module not activated" message and writes no report
        ' element.
        Assert.Contains(TORTERIOMessaging.Messages, Function(m) m.Contains("Module not activated"))
        Assert.Empty(WriteDoc.Elements)
    End Sub

    <Fact>
    Public Sub EntityList_GroupsEntitiesByLayerAndType()
        Dim doc = Open(Lines)
        Dim check As New AcScriptObjects_DWGSTRUCTURE_EntityList With {.ReportGroupBy = "Layer+Object"}
        Grant(check)
        Assert.True(check.executeFunction(doc))
        Dim rows = LastTable().Rows.Cast(Of DataRow).Select(Function(r) r("Layer") & "|" & r("Objecttype") & "|" & r("Count")).ToArray()
        ' There is one row per layer and type pair: two LINEs on A, with the paper-space one left
        ' out, and one CIRCLE on B.
        Assert.Equal({"A|LINE|2", "B|CIRCLE|1"}, rows)
    End Sub

End Class
