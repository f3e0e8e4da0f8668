Imports System.IO
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports DocumentFormat.OpenXml.Packaging
Imports TORTERIO.CBox
Imports TORTERIO.TORTERIOTools
Imports W = DocumentFormat.OpenXml.Wordprocessing

''' <summary>
''' The report: CreateReport writes the buffer into a DOCX copied from the template; ReportHeader,
''' the report overrides and the entity-list screenshots and links as they land in that DOCX.
''' </summary>
Public Class Tests_Report

    ''' <summary>2 LINE on A, 1 CIRCLE on B.</summary>
    Private Shared ReadOnly Plan As String = Dxf("0|LINE|5|1F|8|A|10|0|20|0|11|5|21|0", "0|LINE|8|A|10|0|20|5|11|5|21|5", "0|CIRCLE|8|B|10|20|20|0|40|2")

    ''' <summary>Paragraph texts (tables' cells joined by "|" per row), hyperlink targets and pictures of a written DOCX.</summary>
    Private Class Docx
        Public Paragraphs As New List(Of String)
        Public Rows As New List(Of String)
        Public Links As New List(Of String)
        Public Pictures As New List(Of System.Drawing.Bitmap)
        Public HasHeader As Boolean
        Public Sub New(fileName As String)
            ' The file is opened read-only, so reading a report back never changes it.
            Using doc = WordprocessingDocument.Open(fileName, False)
                Dim main = doc.MainDocumentPart
                ' This is true when the main part has at least one header part, which is where the
                ' template's page header ends up.
                HasHeader = main.HeaderParts.Any
                ' Elements, not Descendants, keeps this to top-level paragraphs, so paragraphs
                ' inside table cells appear only in Rows.
                For Each p In main.Document.Body.Elements(Of W.Paragraph) : Paragraphs.Add(p.InnerText) : Next
                ' Descendants also reaches rows of nested tables, and the header row comes first,
                ' as in "Type|Count".
                For Each r In main.Document.Body.Descendants(Of W.TableRow)
                    Rows.Add(String.Join("|", r.Elements(Of W.TableCell).Select(Function(c) c.InnerText)))
                Next
                ' A w:hyperlink holds only a relationship id, so the target URI is looked up in
                ' the part's hyperlink relationships. First throws if a link has no matching
                ' relationship.
                For Each h In main.Document.Body.Descendants(Of W.Hyperlink)
                    Links.Add(main.HyperlinkRelationships.First(Function(rel) rel.Id = h.Id.Value).Uri.OriginalString)
                Next
                ' Each embedded picture is a Blip whose Embed id names the image part. The part's
                ' stream is decoded into a Bitmap so that tests can check its size and pixels.
                For Each blip In main.Document.Body.Descendants(Of DocumentFormat.OpenXml.Drawing.Blip)
                    Using s = main.GetPartById(blip.Embed.Value).GetStream()
                        Pictures.Add(New System.Drawing.Bitmap(s))
                    End Using
                Next
            End Using
        End Sub
    End Class

    ''' <summary>Runs CreateReport (to the given file, or the default "&lt;&lt;DrawingName&gt;&gt;.docx") and returns the command line it wrote.</summary>
    Private Shared Function Report(doc As Document, ByRef ok As Boolean, Optional fileName As String = Nothing, Optional ignoreIfNoError As Boolean = False) As String
        ' With IgnoreIfNoError set, the report is skipped when the buffer holds nothing found, and
        ' the returned command line then carries the "No errors found" notice.
        Dim check As New AcScriptObjects_CreateReport With {.IgnoreIfNoError = ignoreIfNoError}
        ' The name is only assigned when one is given, so the default "<<DrawingName>>.docx" stays
        ' in force otherwise.
        If fileName IsNot Nothing Then check.ReportFileName = fileName
        Return RunQuiet(check, doc, ok)
    End Function

    ''' <summary>
    ''' Reports with the default name are written beside the drawing, and tests put their own files
    ''' in the same folder, so this folder is where the outputs are looked for.
    ''' </summary>
    Private Shared Function Folder(doc As Document) As String
        Return Path.GetDirectoryName(doc.Name)
    End Function

    ''' <summary>
    ''' Grouping by layer gives Plan two groups, A and B. A size percent of 15 yields 150 px
    ''' screenshots, and the handle link is only added when asked for.
    ''' </summary>
    Private Shared Function EntityList(doc As Document, Optional link As Boolean = False) As DataTable
        Dim check As New AcScriptObjects_DWGSTRUCTURE_EntityList With {.ReportGroupBy = "Layer", .ReportScreenshot = True, .ReportScreenshotSizePercent = 15, .ReportHandleWithLink = link}
        Grant(check)
        ' On failure the collected messages are joined with "|" and shown as the assertion text.
        Assert.True(check.executeFunction(doc), String.Join("|", TORTERIOMessaging.Messages))
        Return LastTable()
    End Function

    <Fact>
    Public Sub CreateReport_WritesHeadingAndObjectTypeTableBesideDrawing()
        ' The drawing is opened as "plan.dxf", so the default report name becomes "plan.docx".
        Dim doc = Open(Plan, "plan.dxf")
        ' The description carries a CR/LF, which the report splits into two paragraphs, "first"
        ' and "second".
        Assert.True(New AcScriptObjects_DWGSTRUCTURE_ReportHeader With {.ReportHeader = "Layers", .ReportDesc = "first" & vbCrLf & "second"}.executeFunction(doc))
        ' ReportMaxDetailLines = 1 cuts the object-type table to its header row plus a single
        ' detail row.
        Assert.True(New AcScriptObjects_DWGSTRUCTURE_ObjectType With {.ReportHeader = "Types", .ReportMaxDetailLines = 1}.executeFunction(doc))
        Dim ok As Boolean
        Report(doc, ok)
        Assert.True(ok)
        ' Writing the report empties the buffer, so a later report starts from nothing.
        Assert.Empty(WriteDoc.Elements)
        Dim d As New Docx(Path.Combine(Folder(doc), "plan.docx"))
        Assert.True(d.HasHeader)
        ' The heading, the description line by line, then the check's heading and its table cut to one row.
        Assert.Equal({"Layers", "first", "second", "Types"}, d.Paragraphs.Where(Function(p) p <> "").Take(4).ToArray())
        Assert.Equal({"Type|Count", "CIRCLE|1"}, d.Rows.ToArray())
    End Sub

    <Fact>
    Public Sub CreateReport_IgnoreIfNoError_WritesOnlyWhenSomethingWasFound()
        ' Only the header is buffered at first, which counts as nothing found.
        Dim doc = Open(Plan)
        Dim file = Path.Combine(Folder(doc), "out.docx"), ok As Boolean
        Call New AcScriptObjects_DWGSTRUCTURE_ReportHeader With {.ReportHeader = "Layers"}.executeFunction(doc)
        ' With IgnoreIfNoError and no results, the run still succeeds (ok is True), but no file is
        ' written and the buffer is cleared all the same.
        Assert.Contains("CBox Report: No errors found.", Report(doc, ok, file, True))
        Assert.True(ok)
        Assert.False(IO.File.Exists(file))
        Assert.Empty(WriteDoc.Elements)

        ' Once a check with results is buffered, the same call writes the file.
        Call New AcScriptObjects_DWGSTRUCTURE_ObjectType().executeFunction(doc)
        Report(doc, ok, file, True)
        Assert.True(ok)
        Assert.Contains("LINE|2", New Docx(file).Rows)
    End Sub

    <Fact>
    Public Sub CreateReport_MissingTemplateOrNameWithoutDocx_IsFatal()
        Dim doc = Open(Plan)
        Call New AcScriptObjects_DWGSTRUCTURE_ReportHeader().executeFunction(doc)
        ' The template existed when it was set and is gone when the report runs.
        Dim template = Path.Combine(Folder(doc), "tpl.docx")
        ' The tutorial template is taken from the folder above the assembly's own folder and
        ' copied beside the drawing.
        IO.File.Copy(Path.Combine(Path.GetDirectoryName(GetType(WriteDoc).Assembly.Location), "..", "CBox_Tutorial_Vorlage.docx"), template)
        Dim check As New AcScriptObjects_CreateReport With {.TemplateFileName = template, .ReportFileName = Path.Combine(Folder(doc), "a.docx")}
        ' The template is removed after the setter has accepted it, so only the report run can
        ' notice that it is gone.
        IO.File.Delete(template)
        Assert.False(check.executeFunction(doc))
        ' "reportdocx" passes the setter (it ends in DOCX) but is no .docx name.
        Dim ok As Boolean
        ' Dropping the dot leaves a name that ends in "docx" but has no ".docx" extension, and the
        ' run rejects it as fatal.
        Report(doc, ok, Path.Combine(Folder(doc), "reportdocx"))
        Assert.False(ok)
        ' Both failures add exactly one fatal message each, in call order, and each message quotes
        ' the offending path.
        Assert.Equal({"[Fatal] Template Filename not valid, file does not exist ('" & template & "'), function cancelled.",
                      "[Fatal] Report Filename not valid ('" & Path.Combine(Folder(doc), "reportdocx") & "'), function cancelled."}, TORTERIOMessaging.Messages.ToArray())
        ' Only the drawing is left in the folder: the template was deleted, and neither failed run
        ' created a report file.
        Assert.Equal({"drawing.dxf"}, Directory.GetFiles(Folder(doc)).Select(Function(f) Path.GetFileName(f)).ToArray())
    End Sub

    <Fact>
    Public Sub EntityList_ScreenshotAndLinkPerGroup()
        Dim doc = Open(Plan)
        ' With links on, each row gets a Lnk_Handle value pointing at a named view for its handle.
        Dim table = EntityList(doc, True)
        ' Rows are read in table order, and the DOCX hyperlinks must come out in that same order.
        Dim links = table.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Lnk_Handle"))).ToArray()
        Dim ok As Boolean
        Report(doc, ok, Path.Combine(Folder(doc), "out.docx"))
        Dim d As New Docx(Path.Combine(Folder(doc), "out.docx"))
        ' The Lnk_Handle column is no column of its own: it links the Handle cell.
        Assert.Equal("Layer|Count|Handle|Screenshot", d.Rows(0))
        ' Each link in the table becomes one hyperlink in the document, with the same target and
        ' order.
        Assert.Equal(links, d.Links.ToArray())
        ' Handle 1F is hexadecimal; 0x1F = 31, so the view is CBOXLINK_31.
        Assert.EndsWith("#CBOXLINK_31", links(0))   ' handle 1F
        Using tr = doc.Database.TransactionManager.StartTransaction
            Dim views As ViewTable = tr.GetObject(doc.Database.ViewTableId, OpenMode.ForRead)
            For Each r As DataRow In table.Rows
                ' The view name is built from the handle text parsed as base 16, for example "1F"
                ' gives 31.
                Dim view = "CBOXLINK_" & Convert.ToInt64(CStr(r("Handle")), 16)
                Assert.Equal("file://" & doc.Name & "#" & view, CStr(r("Lnk_Handle")))
                ' Every linked handle must also have its named view in the drawing's view table,
                ' so the link target exists.
                Assert.True(views.Has(view))
            Next
        End Using
        ' A blank picture per group, 10 px per size percent, on white.
        Assert.Equal(2, d.Pictures.Count)
        Assert.All(d.Pictures, Sub(p)
                                   ' 15 percent times 10 px gives 150 × 150.
                                   Assert.Equal(New System.Drawing.Size(150, 150), p.Size)
                                   ' The centre pixel (75, 75) shows the background colour.
                                   Assert.Equal(System.Drawing.Color.White.ToArgb, p.GetPixel(75, 75).ToArgb)
                               End Sub)
    End Sub

    <Fact>
    Public Sub ReportOverrides_ChangeNextScreenshots_AndResetAfterReportWhenAsked()
        Dim doc = Open(Plan)
        Dim ok As Boolean, file = Path.Combine(Folder(doc), "out.docx")
        ' The overrides are shared state in WriteDoc, so the Finally block restores them even when
        ' an assertion fails.
        Try
            ' With OverridesResetAfterReportOutput, the black background applies to the
            ' screenshots in the next report and is switched off once that report is written.
            Assert.True(New AcScriptObjects_reportOverrides With {.Screenshot_BackgroundColor_Overwrite = True, .Screenshot_BackgroundColor = System.Drawing.Color.Black, .OverridesResetAfterReportOutput = True}.executeFunction(doc))
            EntityList(doc)
            Report(doc, ok, file)
            Assert.Equal(2, New Docx(file).Pictures.Count)
            ' Both group screenshots have a black centre pixel, which shows the override reached
            ' them.
            Assert.All(New Docx(file).Pictures, Sub(p) Assert.Equal(System.Drawing.Color.Black.ToArgb, p.GetPixel(75, 75).ToArgb))
            ' The report output turned the background override off again.
            Assert.False(WriteDoc.Overrides_ScreenshotBackgroundColor_DoOverwrite)

            ' Without the reset the switch stays on after the report.
            Call New AcScriptObjects_reportOverrides With {.Screenshot_DisableAll = True}.executeFunction(doc)
            EntityList(doc)
            Report(doc, ok, file)
            Dim d As New Docx(file)
            Assert.Empty(d.Pictures)
            ' With screenshots disabled, the Screenshot column is dropped from the table, not left
            ' empty.
            Assert.Equal("Layer|Count|Handle", d.Rows(0))
            Assert.True(WriteDoc.Overrides_ScreenshotCreationDisable)
        Finally
            ' The overrides are cleared so that later tests start from the defaults.
            WriteDoc.resetOverrides()
        End Try
    End Sub

    <Fact>
    Public Sub CreateReport_TemplateChoiceSurvivesTheHostsSaveAndLoad()
        ' A second template is placed next to the tutorial one, so the relative name
        ' "..\OENorm_Vorlage.docx" points at an existing file when it is assigned.
        Dim other As String = Path.Combine(My.Application.Info.DirectoryPath, "..", "OENorm_Vorlage.docx")
        File.Copy(Path.Combine(My.Application.Info.DirectoryPath, "..", "CBox_Tutorial_Vorlage.docx"), other, True)
        Dim check As New AcScriptObjects_CreateReport With {.TemplateFileName = "..\OENorm_Vorlage.docx"}
        ' The XmlSerializer round trip stands in for how the host saves and reloads a check's
        ' settings.
        Dim serializer As New Xml.Serialization.XmlSerializer(GetType(AcScriptObjects_CreateReport))
        Dim saved As New StringWriter
        serializer.Serialize(saved, check)
        Dim loaded = CType(serializer.Deserialize(New StringReader(saved.ToString)), AcScriptObjects_CreateReport)
        ' The relative path comes back exactly as given, neither resolved nor replaced by a
        ' default.
        Assert.Equal("..\OENorm_Vorlage.docx", loaded.TemplateFileName)
    End Sub

End Class
