Imports System.IO
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports W = DocumentFormat.OpenXml.Wordprocessing
Imports A = DocumentFormat.OpenXml.Drawing
Imports DW = DocumentFormat.OpenXml.Drawing.Wordprocessing
Imports PIC = DocumentFormat.OpenXml.Drawing.Pictures

Partial Public Class WriteDoc

    ''' <summary>Width of 100 % for pictures: an A4 page less 2.5 cm margins (16 cm, in EMU).</summary>
    Private Const PageWidthEmu As Long = 16L * 360000L

    ''' <summary>
    ''' Copies the template to ReportFile (overwriting it), so its header, footer and styles are
    ''' kept, and appends every buffered element in order. Then the buffer is empty.
    ''' </summary>
    Public Shared Sub CreateReport(TemplateFile As String, ReportFile As String)
        File.Copy(TemplateFile, ReportFile, True)

        Using doc As WordprocessingDocument = WordprocessingDocument.Open(ReportFile, True)
            Dim main As MainDocumentPart = doc.MainDocumentPart
            Dim body As W.Body = main.Document.Body
            ' New content goes before the body's closing section properties.
            Dim sectPr As W.SectionProperties = body.Elements(Of W.SectionProperties).LastOrDefault
            Dim heading1 As String = StyleIdOf(main, "heading 1")
            Dim heading2 As String = StyleIdOf(main, "heading 2")

            ' Drawing ids must be unique in the document, also against pictures in the template.
            Dim parts As New List(Of OpenXmlPart) From {main}
            parts.AddRange(main.HeaderParts)
            parts.AddRange(main.FooterParts)
            Dim picId As UInteger = 0
            For Each part As OpenXmlPart In parts
                For Each dp As DW.DocProperties In part.RootElement.Descendants(Of DW.DocProperties)
                    If dp.Id IsNot Nothing AndAlso dp.Id.Value > picId Then picId = dp.Id.Value
                Next
            Next

            Dim added As New List(Of OpenXmlElement)
            For Each el As ReportElement In Elements
                If el.ResultType = CheckResult.ReportResultType.GroupHeader Then
                    added.Add(HeadingParagraph(el.Header, heading1, "32"))
                Else
                    added.Add(HeadingParagraph(el.Header, heading2, "28"))
                End If
                If Not String.IsNullOrEmpty(el.Description) Then added.AddRange(TextParagraphs(el.Description, Nothing, main))

                For Each dt As DataTable In el.Data.Tables
                    added.Add(DataTableToTable(dt, el, main, picId))
                    ' An empty paragraph keeps two tables from merging into one.
                    added.Add(New W.Paragraph)
                Next

                If el.Screenshot IsNot Nothing Then
                    picId += 1UI
                    added.Add(New W.Paragraph(PictureRun(main, el.Screenshot, el.ScreenshotSizePercent, PageWidthEmu, picId)))
                End If
                If Not String.IsNullOrEmpty(el.ScreenshotText) OrElse Not String.IsNullOrEmpty(el.Hyperlink) Then
                    added.AddRange(TextParagraphs(If(String.IsNullOrEmpty(el.ScreenshotText), el.Hyperlink, el.ScreenshotText), el.Hyperlink, main))
                End If
            Next

            For Each e As OpenXmlElement In added
                If sectPr IsNot Nothing Then body.InsertBefore(e, sectPr) Else body.AppendChild(e)
            Next
            main.Document.Save()
        End Using

        Elements.Clear()
    End Sub

    ''' <summary>
    ''' The style id of a built-in paragraph style, found by its id ("Heading1") or its name
    ''' ("heading 1", also in templates of other languages); Nothing when the template lacks it.
    ''' </summary>
    Private Shared Function StyleIdOf(main As MainDocumentPart, StyleName As String) As String
        If main.StyleDefinitionsPart Is Nothing OrElse main.StyleDefinitionsPart.Styles Is Nothing Then Return Nothing
        Dim id As String = StyleName.Replace(" ", "")
        For Each st As W.Style In main.StyleDefinitionsPart.Styles.Elements(Of W.Style)
            If String.Equals(st.StyleId?.Value, id, StringComparison.OrdinalIgnoreCase) OrElse
               (st.StyleName IsNot Nothing AndAlso String.Equals(st.StyleName.Val?.Value, StyleName, StringComparison.OrdinalIgnoreCase)) Then
                Return st.StyleId.Value
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>A heading in the given style, or a bold run of FontSize (half points) without one.</summary>
    Private Shared Function HeadingParagraph(Text As String, StyleId As String, FontSize As String) As W.Paragraph
        Dim p As New W.Paragraph
        Dim r As New W.Run
        If StyleId IsNot Nothing Then
            p.AppendChild(New W.ParagraphProperties(New W.ParagraphStyleId With {.Val = StyleId}))
        Else
            r.AppendChild(New W.RunProperties(New W.Bold, New W.FontSize With {.Val = FontSize}))
        End If
        r.AppendChild(New W.Text(If(Text, "")) With {.Space = SpaceProcessingModeValues.Preserve})
        p.AppendChild(r)
        Return p
    End Function

    ''' <summary>
    ''' One paragraph per line of Text. With a Link, each line's run is a hyperlink to it
    ''' (external relationship); a link that is no valid URI leaves plain text.
    ''' </summary>
    Private Shared Function TextParagraphs(Text As String, Link As String, main As MainDocumentPart, Optional Bold As Boolean = False) As List(Of W.Paragraph)
        Dim ret As New List(Of W.Paragraph)
        Dim relId As String = Nothing
        Dim uri As Uri = Nothing
        If Not String.IsNullOrEmpty(Link) AndAlso Uri.TryCreate(Link, UriKind.RelativeOrAbsolute, uri) Then
            relId = main.AddHyperlinkRelationship(uri, True).Id
        End If
        For Each line As String In Text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(CChar(vbLf))
            Dim r As New W.Run
            If relId IsNot Nothing Then
                r.AppendChild(New W.RunProperties(New W.Color With {.Val = "0563C1"}, New W.Underline With {.Val = W.UnderlineValues.Single}))
            ElseIf Bold Then
                r.AppendChild(New W.RunProperties(New W.Bold))
            End If
            r.AppendChild(New W.Text(line) With {.Space = SpaceProcessingModeValues.Preserve})
            If relId IsNot Nothing Then
                ret.Add(New W.Paragraph(New W.Hyperlink(r) With {.Id = relId, .History = True}))
            Else
                ret.Add(New W.Paragraph(r))
            End If
        Next
        Return ret
    End Function

    ''' <summary>
    ''' A Word table of the DataTable: captions as the head row, then at most MaxDetailLines rows
    ''' (all when &lt;= 0). A "Lnk_&lt;col&gt;" column is not shown; its value links the &lt;col&gt; cell.
    ''' </summary>
    Private Shared Function DataTableToTable(dt As DataTable, el As ReportElement, main As MainDocumentPart, ByRef picId As UInteger) As W.Table
        Dim tbl As New W.Table(New W.TableProperties(
            New W.TableWidth With {.Width = "5000", .Type = W.TableWidthUnitValues.Pct},
            New W.TableBorders(
                New W.TopBorder With {.Val = W.BorderValues.Single, .Size = 4UI},
                New W.LeftBorder With {.Val = W.BorderValues.Single, .Size = 4UI},
                New W.BottomBorder With {.Val = W.BorderValues.Single, .Size = 4UI},
                New W.RightBorder With {.Val = W.BorderValues.Single, .Size = 4UI},
                New W.InsideHorizontalBorder With {.Val = W.BorderValues.Single, .Size = 4UI},
                New W.InsideVerticalBorder With {.Val = W.BorderValues.Single, .Size = 4UI})))

        Dim cols As New List(Of DataColumn)
        For Each col As DataColumn In dt.Columns
            If Not col.ColumnName.StartsWith("Lnk_", StringComparison.OrdinalIgnoreCase) Then cols.Add(col)
        Next

        ' Pictures in cells stay inside their column (equal widths, less the default cell margins).
        Dim cellWidthEmu As Long = PageWidthEmu \ System.Math.Max(cols.Count, 1) - 2L * 68580L

        Dim grid As New W.TableGrid
        For Each col As DataColumn In cols
            grid.AppendChild(New W.GridColumn With {.Width = CStr(9000 \ System.Math.Max(cols.Count, 1))})
        Next
        tbl.AppendChild(grid)

        Dim head As New W.TableRow(New W.TableRowProperties(New W.TableHeader))
        For Each col As DataColumn In cols
            head.AppendChild(New W.TableCell(TextParagraphs(col.Caption, Nothing, main, True)))
        Next
        tbl.AppendChild(head)

        Dim rowCount As Integer = 0
        For Each row As DataRow In dt.Rows
            rowCount += 1
            If el.MaxDetailLines > 0 AndAlso rowCount > el.MaxDetailLines Then Exit For
            Dim tr As New W.TableRow
            For Each col As DataColumn In cols
                Dim cell As New W.TableCell
                Dim value As Object = row(col)
                If TypeOf value Is System.Drawing.Image Then
                    picId += 1UI
                    cell.AppendChild(New W.Paragraph(PictureRun(main, value, el.ScreenshotSizePercent, cellWidthEmu, picId)))
                Else
                    Dim link As String = Nothing
                    Dim linkCol As String = "Lnk_" & col.ColumnName
                    If dt.Columns.Contains(linkCol) AndAlso Not IsDBNull(row(linkCol)) Then link = CStr(row(linkCol))
                    Dim text As String = If(IsDBNull(value) OrElse value Is Nothing, "", value.ToString)
                    cell.Append(TextParagraphs(text, link, main))
                End If
                tr.AppendChild(cell)
            Next
            tbl.AppendChild(tr)
        Next
        Return tbl
    End Function

    ''' <summary>
    ''' A run with the picture inline (PNG image part), SizePercent percent of the page width wide
    ''' (100 when &lt;= 0, at most the page width and MaxWidthEmu), keeping the aspect ratio.
    ''' </summary>
    Private Shared Function PictureRun(main As MainDocumentPart, img As System.Drawing.Image, SizePercent As Integer, MaxWidthEmu As Long, picId As UInteger) As W.Run
        Dim imgPart As ImagePart = main.AddImagePart(ImagePartType.Png)
        Using ms As New MemoryStream
            img.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
            ms.Position = 0
            imgPart.FeedData(ms)
        End Using
        Dim relId As String = main.GetIdOfPart(imgPart)

        If SizePercent <= 0 OrElse SizePercent > 100 Then SizePercent = 100
        Dim cx As Long = System.Math.Min(PageWidthEmu * SizePercent \ 100, MaxWidthEmu)
        Dim cy As Long = CLng(cx * img.Height / System.Math.Max(img.Width, 1))

        Dim inline As New DW.Inline(
            New DW.Extent With {.Cx = cx, .Cy = cy},
            New DW.EffectExtent With {.LeftEdge = 0L, .TopEdge = 0L, .RightEdge = 0L, .BottomEdge = 0L},
            New DW.DocProperties With {.Id = picId, .Name = "Picture " & picId},
            New DW.NonVisualGraphicFrameDrawingProperties(New A.GraphicFrameLocks With {.NoChangeAspect = True}),
            New A.Graphic(New A.GraphicData(
                New PIC.Picture(
                    New PIC.NonVisualPictureProperties(
                        New PIC.NonVisualDrawingProperties With {.Id = 0UI, .Name = "Picture " & picId & ".png"},
                        New PIC.NonVisualPictureDrawingProperties),
                    New PIC.BlipFill(
                        New A.Blip With {.Embed = relId},
                        New A.Stretch(New A.FillRectangle)),
                    New PIC.ShapeProperties(
                        New A.Transform2D(New A.Offset With {.X = 0L, .Y = 0L}, New A.Extents With {.Cx = cx, .Cy = cy}),
                        New A.PresetGeometry(New A.AdjustValueList) With {.Preset = A.ShapeTypeValues.Rectangle}))
            ) With {.Uri = "http://schemas.openxmlformats.org/drawingml/2006/picture"})
        ) With {.DistanceFromTop = 0UI, .DistanceFromBottom = 0UI, .DistanceFromLeft = 0UI, .DistanceFromRight = 0UI}

        Return New W.Run(New W.Drawing(inline))
    End Function

End Class
