' Collects entities from a block table record through the caller's transaction, filtering them by
' layer, type, block name or properties not taken from the layer. It also lists layers and
' paper-space layouts, and produces preview images and file links to named views for entities.
' Every method that reads objects does so through the Transaction passed in, and entities come
' back opened for read, so the caller must keep that transaction open while using them. Most layer
' and block matches ignore case. The list-based GetElements compares layer names exactly through
' List.Contains. createHyperLink may add a named view to the drawing.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.BoundaryRepresentation
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports System.ComponentModel

Public Class CheckBase

    ''' <summary>
    ''' Keeps entities whose layer equals layerName exactly, ignoring case; there is no wildcard
    ''' matching, unlike GetElements(Of T). For example, layer 'Walls' matches 'WALLS'.
    ''' </summary>
    Public Shared Function GetElementsFromLayer(ta As Transaction, bltabrec As BlockTableRecord, layerName As String) As List(Of Entity)

        Dim elements = New List(Of Entity)

        For Each entId As ObjectId In bltabrec

            Dim ent As Entity = ta.GetObject(entId, OpenMode.ForRead)
            If ent Is Nothing OrElse ent.Layer.ToLower <> layerName.ToLower Then Continue For
            elements.Add(ent)

        Next

        Return elements

    End Function

    ''' <summary>
    ''' Names AutoCAD uses for properties taken from the layer or block; they are compared
    ''' lowercased against the Linetype and Material strings.
    ''' </summary>
    Public Const ByLayer = "ByLayer"
    Public Const ByBlock = "ByBlock"

    ''' <summary>
    ''' Sorts each entity into up to five lists, one per property not taken from its layer, so an
    ''' entity can appear in several lists or in none. The dictionary always has all five keys, even
    ''' when a list is empty.
    ''' </summary>
    Public Shared Function GetElemenstsNotByLayer(ta As Transaction, bltabrec As BlockTableRecord) As Dictionary(Of String, List(Of Entity))

        Dim out = New Dictionary(Of String, List(Of Entity))
        Dim farben = New List(Of Entity)
        Dim linetypes = New List(Of Entity)
        Dim lineweights = New List(Of Entity)
        Dim transparencies = New List(Of Entity)
        Dim material = New List(Of Entity)

        For Each entId As ObjectId In bltabrec

            Dim ent As Entity = ta.GetObject(entId, OpenMode.ForRead)
            If ent IsNot Nothing Then
                ' ColorMethod also covers ByBlock and explicit colors, so both count as overrides
                ' here.
                If ent.Color.ColorMethod <> ColorMethod.ByLayer Then farben.Add(ent)
                If ent.Linetype.ToLower <> ByLayer.ToLower Then linetypes.Add(ent)
                ' -1 is the LineWeight.ByLayer value, so ByBlock, Default or a fixed weight all
                ' count as overrides.
                If ent.LineWeight <> -1 Then lineweights.Add(ent)
                If ent.Transparency <> New Transparency Then transparencies.Add(ent)
                If ent.Material.ToLower <> ByLayer.ToLower Then material.Add(ent)

            End If


        Next

        ' A short language code starting with DE, in any case, gives German keys, and any other
        ' code gives English keys. Callers that read the dictionary by key must make the same
        ' check; only 'Material' is the same in both.
        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
            out.Add("Farbe", farben)
            out.Add("Linientyp", linetypes)
            out.Add("Linienstärke", lineweights)
            out.Add("Transparenz", transparencies)
            out.Add("Material", material)
        Else
            out.Add("Color", farben)
            out.Add("Linetype", linetypes)
            out.Add("Lineweight", lineweights)
            out.Add("Transparency", transparencies)
            out.Add("Material", material)
        End If


        Return out
    End Function

    ''' <summary>
    ''' Typed wrappers over GetElements(Of T), where layerName acts as a Like pattern, so '*' and
    ''' '?' work as wildcards.
    ''' </summary>
    Public Shared Function GetHatchFromLayer(ta As Transaction, bltabrec As BlockTableRecord, layerName As String) As List(Of Hatch)

        Return GetElements(Of Hatch)(ta, bltabrec, layerName)

    End Function


    Public Shared Function GetPolyFromLayer(ta As Transaction, bltabrec As BlockTableRecord, layerName As String) As List(Of Polyline)

        Return GetElements(Of Polyline)(ta, bltabrec, layerName)

    End Function


    Public Shared Function GetBlkFromLayer(ta As Transaction, bltabrec As BlockTableRecord, layerName As String) As List(Of BlockReference)

        Return GetElements(Of BlockReference)(ta, bltabrec, layerName)

    End Function

    ''' <summary>
    ''' The layer is ignored, and every reference in the record whose block name matches blkName
    ''' ignoring case is returned.
    ''' </summary>
    Public Shared Function GetBlkByName(ta As Transaction, bltabrec As BlockTableRecord, blkName As String) As List(Of BlockReference)

        Dim elements = New List(Of BlockReference)

        For Each entId As ObjectId In bltabrec

            Dim ent As Entity = ta.GetObject(entId, OpenMode.ForRead)
            If ent IsNot Nothing AndAlso TypeOf ent Is BlockReference Then
                If CType(ent, BlockReference).Name.ToLower = blkName.ToLower Then elements.Add(ent)
            End If

        Next

        Return elements

    End Function

    ''' <summary>
    ''' Works on an already collected sequence and needs no transaction. Null entries and entities
    ''' on layerName, compared ignoring case, are both dropped.
    ''' </summary>
    Public Shared Function GetElementsNotOnLayer(elements As IEnumerable(Of Entity), layerName As String) As List(Of Entity)

        Dim elementsNotOnLayer = New List(Of Entity)

        For Each ent As Entity In elements
            If ent Is Nothing OrElse ent.Layer.ToLower = layerName.ToLower Then Continue For
            elementsNotOnLayer.Add(ent)
        Next

        Return elementsNotOnLayer

    End Function

    ''' <summary>
    ''' Type tests use TypeOf, so subclasses of T also match. For example, GetElements(Of Curve)
    ''' returns polylines, lines and arcs alike.
    ''' </summary>
    Public Shared Function GetElements(Of T As Entity)(ta As Transaction, bltabrec As BlockTableRecord, Optional layerName As String = Nothing, Optional invertType As Boolean = False) As List(Of T)

        Dim elements = New List(Of T)

        For Each entId As ObjectId In bltabrec

            Dim ent As Entity = ta.GetObject(entId, OpenMode.ForRead)

            ' AndAlso binds tighter than OrElse, so this skips null entities, non-T entities when
            ' invertType is False, and T entities when invertType is True.
            If ent Is Nothing OrElse Not TypeOf ent Is T AndAlso Not invertType OrElse TypeOf ent Is T AndAlso invertType Then Continue For

            ' Nothing for layerName turns off the layer test. Otherwise Like is applied to both
            ' lowercased strings, so the pattern 'a-*' matches layers 'A-Walls' and 'a-doors'.
            If layerName Is Nothing OrElse ent.Layer.ToLower Like layerName.ToLower Then elements.Add(ent)

        Next

        Return elements

    End Function

    ''' <summary>
    ''' Non-generic variant taking a list of types and an optional list of exact layer names; each
    ''' filter can be inverted on its own.
    ''' </summary>
    Public Shared Function GetElements(ta As Transaction, bltabrec As BlockTableRecord, types As List(Of Type), Optional layerNames As List(Of String) = Nothing, Optional invertType As Boolean = False, Optional invertLayers As Boolean = False) As List(Of Entity)

        Dim elements = New List(Of Entity)

        ' A null or empty types list keeps nothing, because add starts False and no loop pass can
        ' set it, whether or not invertType is set.
        If types Is Nothing Then types = New List(Of Type)

        For Each entId As ObjectId In bltabrec

            Dim ent As Entity = ta.GetObject(entId, OpenMode.ForRead)
            If ent IsNot Nothing Then

                Dim entType = ent.GetType
                ' This starting value decides the fate of entities that match none of the listed
                ' types: they are kept only when a non-empty list is inverted.
                Dim add = invertType AndAlso types.Count > 0

                For Each tp In types

                    ' With invertType, an entity is kept only if it matches none of the entries.
                    ' For example, with {Hatch, Polyline} neither a Hatch nor a Polyline is kept.
                    If tp.IsAssignableFrom(entType) Then

                        add = Not invertType
                        Exit For

                    End If

                Next

                ' The layer test runs only for entities the type test accepted. With Nothing every
                ' layer passes; otherwise Contains is case-sensitive, so {'Walls'} with
                ' invertLayers keeps entities on 'walls'.
                If add Then add = layerNames Is Nothing OrElse layerNames.Contains(ent.Layer) AndAlso Not invertLayers OrElse Not layerNames.Contains(ent.Layer) AndAlso invertLayers

                If add Then elements.Add(ent)

            End If

        Next

        Return elements

    End Function

    ''' <summary>
    ''' Returns the names of valid, non-erased layers that match at least one Like pattern, using
    ''' the file's Option Compare setting.
    ''' </summary>
    Public Shared Function LayersToList(ta As Transaction, db As Database, Optional filter As String = Nothing) As List(Of String)

        Dim result = New List(Of String)
        Dim lt As LayerTable = TryCast(ta.GetObject(db.LayerTableId, OpenMode.ForRead), LayerTable)
        Dim filters As Array

        ' Step through each layer table record
        If Not String.IsNullOrEmpty(filter) Then
            ' Parts may be separated by ";" or ",". They are trimmed, so "A, B" yields the
            ' pattern "B". Names are not lowercased here.
            filters = filter.Replace(";", ",").Split(",").Select(Function(s) s.Trim).ToArray
        Else
            ' Without a filter, the single pattern '*' matches every layer name.
            filters = {"*"}
        End If

        For Each layerId As ObjectId In lt

            If layerId.IsValid AndAlso Not layerId.IsErased Then

                Dim ltr As LayerTableRecord = TryCast(ta.GetObject(layerId, OpenMode.ForRead), LayerTableRecord)

                If ltr IsNot Nothing Then
                    For Each f As String In filters
                        ' A name is added only once even if several patterns match, because the
                        ' loop exits at the first match.
                        If ltr.Name Like f Then
                            result.Add(ltr.Name)
                            Exit For
                        End If
                    Next
                End If

            End If

        Next

        Return result

    End Function

    ''' <summary>
    ''' Takes every layout in the layout dictionary except the one named MODEL, compared in upper
    ''' case, so only paper-space layouts remain.
    ''' </summary>
    Public Shared Function GetLayouts(ta As Transaction, db As Database) As List(Of Layout)

        Dim layoutsToList As New List(Of Layout)
        Dim layoutDict As DBDictionary = TryCast(ta.GetObject(db.LayoutDictionaryId, OpenMode.ForRead), DBDictionary)

        If layoutDict IsNot Nothing Then

            For Each lo As DBDictionaryEntry In layoutDict
                Dim layout As Layout = TryCast(ta.GetObject(lo.Value, OpenMode.ForRead), Layout)
                If layout.LayoutName.ToUpper <> "MODEL" Then layoutsToList.Add(layout)
            Next


        End If

        Return layoutsToList

    End Function

    Public Shared Function XC() As Boolean

        Return True

    End Function

    ''' <summary>
    ''' Fallback size for callers that pass no image size.
    ''' </summary>
    Private Shared DefaultImageSize As System.Drawing.Size = New System.Drawing.Size(1000, 1000)

    ''' <summary>
    ''' Zooms the editor to the entity's extents and captures the screen, leaving the current view
    ''' changed afterwards. Returns Nothing when the document or entity is null, or when no extents
    ''' are found.
    ''' </summary>
    Public Shared Function TakeScreenshot(AcadDoc As Document, ent As Entity, Optional ImgSize As System.Drawing.Size = Nothing, Optional selectElement As Boolean = False) As System.Drawing.Bitmap

        Dim retVal As System.Drawing.Bitmap = Nothing
        ' Size is a structure, so an omitted argument arrives as an empty size, which compares
        ' equal to Nothing.
        If ImgSize = Nothing Then ImgSize = DefaultImageSize


            If AcadDoc IsNot Nothing AndAlso ent IsNot Nothing Then
                Dim pt1 As New Point3d
                Dim pt2 As New Point3d
                If TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectExtents(ent, pt1, pt2) = True Then

                    ' The view center is the midpoint of the extents, flattened onto the XY plane.
                    ' For example, extents (0,0)-(40,10) give center (20,5), width 40 and height
                    ' 10.
                    Dim vTBL As ViewTableRecord = New ViewTableRecord() With {
                        .CenterPoint = (pt1 + (pt2 - pt1) / 2).Convert2d(New Plane),
                        .Height = Math.Abs(pt2.Y - pt1.Y),
                        .Width = Math.Abs(pt2.X - pt1.X)
                    }

                    AcadDoc.Editor.SetCurrentView(vTBL)

                    ' Captures the whole main window, not only the drawing area, in screen pixels
                    ' (scaled displays included), and scales the capture to ImgSize.
                    Dim Win = Autodesk.AutoCAD.Windows.WindowExtension.GetLocation(Autodesk.AutoCAD.ApplicationServices.Core.Application.MainWindow)
                    Dim WinSize = Autodesk.AutoCAD.Windows.WindowExtension.GetSize(Autodesk.AutoCAD.ApplicationServices.Core.Application.MainWindow)
                    Dim bm = New System.Drawing.Bitmap(WinSize.Width, WinSize.Height, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
                    Using screen = System.Drawing.Graphics.FromImage(bm)
                        screen.CopyFromScreen(Win.X, Win.Y, 0, 0, WinSize, System.Drawing.CopyPixelOperation.SourceCopy)
                    End Using
                    ' Scaling to ImgSize does not keep the window's aspect ratio; the full-size
                    ' capture is disposed once the scaled copy exists.
                    retVal = New System.Drawing.Bitmap(bm, ImgSize)
                    bm.Dispose()

                End If


            End If


        Return retVal

    End Function

    ''' <summary>
    ''' Hands all image work to an external model-space preview routine. Returns an empty dictionary
    ''' for a null document or a null or empty list.
    ''' </summary>
    Public Shared Function TakeScreenshots(AcadDoc As Document, ents As List(Of Entity), ImgSize As System.Drawing.Size, ScreenshotBackgroundColor As System.Drawing.Color, Optional selectElement As Boolean = False) As Dictionary(Of Entity, System.Drawing.Bitmap)

        Dim retVal As New Dictionary(Of Entity, System.Drawing.Bitmap)
        If AcadDoc Is Nothing OrElse ents Is Nothing OrElse (ents?.Count <= 0) Then Return retVal

        If ImgSize = Nothing Then
            ImgSize = DefaultImageSize
        End If

        retVal = TORTERIO.TORTERIOAcadConn.TORTERIOAcBlockPreview.getImages(AcadDoc, TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpaceID(AcadDoc.Database), ents, ImgSize, ScreenshotBackgroundColor, False)

        Return retVal

    End Function

    ''' <summary>
    ''' Resolves the ids through the given transaction and skips any that are not entities. It
    ''' renders the previews in one batch and keys the images by ObjectId. Returns Nothing, not an
    ''' empty dictionary, when no image comes back.
    ''' </summary>
    Public Shared Function TakeScreenshots(ByRef AcadDoc As Document, ByRef Tract As Transaction, ByRef ObjIDs As ObjectIdCollection, ImgSize As System.Drawing.Size, ScreenshotBackgroundColor As System.Drawing.Color) As Dictionary(Of ObjectId, System.Drawing.Bitmap)

        ' Vorschau über TORTERIOAcBlockPreview, wegen des Wechsels zwischen Modelspace und Layout, da hier sonst die Bildakzentuierung nicht funktioniert
        Dim addedents As New List(Of Entity)
        For Each ObjId As ObjectId In ObjIDs
            Dim ent As Entity = TryCast(Tract.GetObject(ObjId, OpenMode.ForRead), Entity)
            If ent IsNot Nothing Then addedents.Add(ent)
        Next

        Dim dict As Dictionary(Of Entity, System.Drawing.Bitmap)
        dict = TORTERIO.TORTERIOAcadConn.TORTERIOAcBlockPreview.getImages(AcadDoc, TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpaceID(AcadDoc.Database), addedents, ImgSize, ScreenshotBackgroundColor, False)

        Dim retval As Dictionary(Of ObjectId, System.Drawing.Bitmap) = Nothing
        If Not dict Is Nothing AndAlso dict.Count > 0 Then

            retval = New Dictionary(Of ObjectId, System.Drawing.Bitmap)

            For Each pair In dict
                retval.Add(pair.Key.ObjectId, pair.Value)
            Next

        End If

        Return retval

    End Function

    ''' <summary>
    ''' Builds a file link to the drawing and a named view framing the entity. Missing extents or
    ''' any exception give an empty string instead.
    ''' </summary>
    Public Shared Function createHyperLink(ByRef TrAct As Transaction, ByRef ObjID As ObjectId) As String

        Dim resultlink As String = ""
        Try
            'focus operation for navigation purposes
            Dim acDBent As Entity = TrAct.GetObject(ObjID, OpenMode.ForRead)
            Dim pt1 As Point3d = Nothing
            pt1 = New Point3d
            Dim pt2 As Point3d = Nothing
            pt2 = New Point3d
            If TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectExtents(acDBent, pt1, pt2) = True Then
                Dim DocViewTbl As ViewTable = TrAct.GetObject(ObjID.Database.ViewTableId, OpenMode.ForRead)
                ' The handle is written as a decimal number, so handle 2A3 gives view
                ' 'CBOXLINK_675'.
                Dim newViewName As String = "CBOXLINK_" & ObjID.Handle.Value.ToString

                ' One view is created per handle, and later calls reuse it, so the view keeps the
                ' extents it had when first created.
                If Not DocViewTbl.Has(newViewName) Then
                    Dim vTBL As ViewTableRecord = New ViewTableRecord() With {
                        .CenterPoint = New Point2d((pt2.X + pt1.X) / 2, (pt2.Y + pt1.Y) / 2),
                        .Height = Math.Abs(pt2.Y - pt1.Y),
                        .Width = Math.Abs(pt2.X - pt1.X),
                        .Name = newViewName,
                        .IsPaperspaceView = False
                    }
                    ' The table was opened for read, so it must be upgraded before Add. The new
                    ' record must then be registered with the transaction, or it would not be
                    ' committed with it.
                    If DocViewTbl.IsWriteEnabled = False Then
                        DocViewTbl.UpgradeOpen()
                    End If
                    DocViewTbl.Add(vTBL)
                    TrAct.AddNewlyCreatedDBObject(vTBL, True) 'hinzufügen

                End If
                ' The view name follows '#' after the drawing's file path.
                resultlink = "file://" & ObjID.Database.Filename & "#" & newViewName
            End If
        Catch ex As Exception
            resultlink = ""
        End Try

        Return resultlink

    End Function

    ''' <summary>
    ''' The Description attributes give the display text for each member; for example, Bemassung
    ''' shows as 'Dimension'.
    ''' </summary>
    Public Enum ElementTypes
        <Description("Polyline")> Polyline 'type polyline
        <Description("Polyline closed")> PolylineClosed 'type polyline
        <Description("Block")> Block 'type block
        <Description("Hatch")> Hatch 'type hatch
        <Description("HatchSolid")> HatchSolid 'type hatch solid
        <Description("Text")> Text 'type text
        <Description("Solid")> Solid 'type solid
        <Description("Dimension")> Bemassung 'type dimension
        <Description("Spline")> Spline 'type spline
        <Description("Polyline open")> PolylineOpen 'type polyline
    End Enum

End Class
