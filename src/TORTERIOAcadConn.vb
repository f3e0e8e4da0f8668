Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Namespace Global.TORTERIO.TORTERIOAcadConn

    ''' <summary>Selection and lookup helpers on the CAD program's drawing.</summary>
    Public NotInheritable Class TORTERIOAcTools

        ''' <summary>
        ''' Selects, without user interaction, the entities whose DXF name matches ObjectTypes
        ''' (comma list, wildcards; "*" or "" = all) on the layers matching LayerFilter (the same),
        ''' in model space only or in model space and all layouts. Returns Nothing when nothing
        ''' matched. p5 and p6 are not used: every caller passes False and "".
        ''' </summary>
        Public Shared Function getSelectionSet_ByObjectType(ed As Editor, ObjectTypes As String, LayerFilter As String, ModelSpaceOnly As Boolean,
                                                            Optional p5 As Boolean = False, Optional p6 As String = "") As SelectionSet
            Dim Filter As New List(Of TypedValue)
            Dim Types As String = If(ObjectTypes, "").Trim.Replace(";", ",")
            If Types <> "" AndAlso Types <> "*" Then Filter.Add(New TypedValue(CInt(DxfCode.Start), Types))
            Return SelectAll(ed, Filter, LayerFilter, ModelSpaceOnly)
        End Function

        ''' <summary>
        ''' Selects the block references whose block name matches BlockNames (comma or ";" list,
        ''' wildcards; "*" or "" = all), as getSelectionSet_ByObjectType does for types. References to
        ''' a dynamic block point at anonymous copies ("*U12"); their names are added, escaped with a
        ''' backquote, so these references are found by the dynamic block's name.
        ''' </summary>
        Public Shared Function getSelectionSet_ByBlockNames(ed As Editor, BlockNames As String, LayerFilter As String, ModelSpaceOnly As Boolean,
                                                            Optional p5 As Boolean = False, Optional p6 As String = "") As SelectionSet
            Dim Filter As New List(Of TypedValue) From {New TypedValue(CInt(DxfCode.Start), "INSERT")}
            Dim Names As String = If(BlockNames, "").Trim.Replace(";", ",")
            If Names <> "" AndAlso Names <> "*" Then
                Dim db As Database = ed.Document.Database
                Dim tr As Transaction = db.TransactionManager.StartTransaction
                Try
                    Dim Added As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                    For Each RefId As ObjectId In getBlockRefsByName(tr, db, Names)
                        Dim BlkRef As BlockReference = tr.GetObject(RefId, OpenMode.ForRead)
                        If BlkRef.Name.StartsWith("*") AndAlso Added.Add(BlkRef.Name) Then Names &= ",`" & BlkRef.Name
                    Next
                Finally
                    tr.Dispose()
                End Try
                Filter.Add(New TypedValue(CInt(DxfCode.BlockName), Names))
            End If
            Return SelectAll(ed, Filter, LayerFilter, ModelSpaceOnly)
        End Function

        ''' <summary>Adds the layer and space groups to Filter and selects; Nothing when nothing matched.</summary>
        Private Shared Function SelectAll(ed As Editor, Filter As List(Of TypedValue), LayerFilter As String, ModelSpaceOnly As Boolean) As SelectionSet
            Dim Layers As String = If(LayerFilter, "").Trim.Replace(";", ",")
            If Layers <> "" AndAlso Layers <> "*" Then Filter.Add(New TypedValue(CInt(DxfCode.LayerName), Layers))
            If ModelSpaceOnly Then Filter.Add(New TypedValue(CInt(DxfCode.LayoutName), "Model"))
            Dim Result As PromptSelectionResult = ed.SelectAll(New SelectionFilter(Filter.ToArray))
            If Result Is Nothing OrElse Result.Status <> PromptStatus.OK Then Return Nothing
            Return Result.Value
        End Function

        ''' <summary>
        ''' The entity's bounding box in world coordinates. False, without throwing, when the entity
        ''' has no extents.
        ''' </summary>
        Public Shared Function getObjectExtents(ent As Entity, ByRef MinPoint As Point3d, ByRef MaxPoint As Point3d) As Boolean
            Try
                Dim Ext As Extents3d = ent.GeometricExtents
                MinPoint = Ext.MinPoint
                MaxPoint = Ext.MaxPoint
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>Id of the model-space block table record.</summary>
        Public Shared Function getModelSpaceID(db As Database) As ObjectId
            Dim tr As Transaction = db.TransactionManager.StartTransaction
            Try
                Dim bt As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForRead)
                For Each id As ObjectId In bt
                    If id.IsValid AndAlso Not id.IsErased Then
                        Dim btr As BlockTableRecord = tr.GetObject(id, OpenMode.ForRead)
                        If String.Equals(btr.Name, "*Model_Space", StringComparison.OrdinalIgnoreCase) Then Return id
                    End If
                Next
            Finally
                tr.Dispose()
            End Try
            Return ObjectId.Null
        End Function

        ''' <summary>
        ''' Ids of the block references whose effective block name matches BlockName (comma list,
        ''' wildcards, case ignored): references to a dynamic block's anonymous copies count under
        ''' the dynamic block's name. Empty when none.
        ''' </summary>
        Public Shared Function getBlockRefsByName(tr As Transaction, db As Database, BlockName As String) As ObjectIdCollection
            Dim RetVal As New ObjectIdCollection
            Dim Pattern As String = If(BlockName, "").Trim.Replace(";", ",")
            If Pattern = "" Then Return RetVal

            Dim Records As New List(Of BlockTableRecord)
            Dim DynamicCopies As New HashSet(Of ObjectId)
            Dim bt As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForRead)
            For Each id As ObjectId In bt
                If id.IsValid AndAlso Not id.IsErased Then
                    Dim btr As BlockTableRecord = tr.GetObject(id, OpenMode.ForRead)
                    If btr.IsLayout Then Continue For
                    Records.Add(btr)
                    If btr.IsDynamicBlock Then
                        For Each AnonId As ObjectId In btr.GetAnonymousBlockIds
                            DynamicCopies.Add(AnonId)
                        Next
                    End If
                End If
            Next

            Dim Found As New HashSet(Of ObjectId)
            For Each btr As BlockTableRecord In Records
                ' A dynamic block's copy is reached through the dynamic block, by its name.
                If DynamicCopies.Contains(btr.ObjectId) Then Continue For
                If Not Autodesk.AutoCAD.Internal.Utils.WcMatchEx(btr.Name, Pattern, True) Then Continue For
                Dim Defs As New List(Of BlockTableRecord) From {btr}
                If btr.IsDynamicBlock Then
                    For Each AnonId As ObjectId In btr.GetAnonymousBlockIds
                        If AnonId.IsValid AndAlso Not AnonId.IsErased Then Defs.Add(tr.GetObject(AnonId, OpenMode.ForRead))
                    Next
                End If
                For Each Def As BlockTableRecord In Defs
                    For Each RefId As ObjectId In Def.GetBlockReferenceIds(True, False)
                        If RefId.IsValid AndAlso Not RefId.IsErased AndAlso Found.Add(RefId) Then RetVal.Add(RefId)
                    Next
                Next
            Next
            Return RetVal
        End Function

        ''' <summary>Opens every valid, not erased object of the selection set in tr.</summary>
        Public Shared Function SelectionSet_to_DBObjectCollection(ss As SelectionSet, tr As Transaction, mode As OpenMode) As DBObjectCollection
            Dim RetVal As New DBObjectCollection
            If ss Is Nothing Then Return RetVal
            For Each id As ObjectId In ss.GetObjectIds
                If id.IsValid AndAlso Not id.IsErased Then RetVal.Add(tr.GetObject(id, mode))
            Next
            Return RetVal
        End Function

        ''' <summary>Opens the object in tr.</summary>
        Public Shared Function getObjectByObjectID(tr As Transaction, id As ObjectId, mode As OpenMode) As DBObject
            Return tr.GetObject(id, mode)
        End Function

        ''' <summary>Text of the attribute with the tag Tag (case ignored); "" when there is none.</summary>
        Public Shared Function BlockRefGetAttValue(tr As Transaction, atts As AttributeCollection, Tag As String) As String
            If atts Is Nothing OrElse Tag Is Nothing Then Return ""
            For Each id As ObjectId In atts
                If id.IsValid AndAlso Not id.IsErased Then
                    Dim Att As AttributeReference = TryCast(tr.GetObject(id, OpenMode.ForRead), AttributeReference)
                    If Att IsNot Nothing AndAlso String.Equals(Att.Tag, Tag, StringComparison.OrdinalIgnoreCase) Then Return If(Att.TextString, "")
                End If
            Next
            Return ""
        End Function

        ''' <summary>
        ''' Insertion point of a text as the user sees it: Position for left/baseline justified text,
        ''' otherwise the alignment point.
        ''' </summary>
        Public Shared Function getTextPositionPoint(txt As DBText) As Point3d
            If txt.HorizontalMode = TextHorizontalMode.TextLeft AndAlso txt.VerticalMode = TextVerticalMode.TextBase Then Return txt.Position
            Return txt.AlignmentPoint
        End Function

    End Class

    ''' <summary>Connection to the CAD program's command line.</summary>
    Public NotInheritable Class TORTERIOAcConn

        ''' <summary>
        ''' Writes the message as a line on the active document's command line (standard output when
        ''' no document is open). flag1 to flag3 are not used: every caller passes True, False, True.
        ''' </summary>
        Public Shared Sub AcSendMessage(Message As String, Optional flag1 As Boolean = True, Optional flag2 As Boolean = False, Optional flag3 As Boolean = True)
            Dim Doc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
            If Doc IsNot Nothing Then
                Doc.Editor.WriteMessage(Message & vbLf)
            Else
                Console.WriteLine(Message)
            End If
        End Sub

    End Class

    ''' <summary>Previews of entities from the CAD program's renderer.</summary>
    Public NotInheritable Class TORTERIOAcBlockPreview

        ''' <summary>
        ''' One picture per entity, zoomed to it, of ImgSize on BackgroundColor, keyed by the given
        ''' Entity instances. Entities without extents are left out. SpaceId (the space the
        ''' entities are shown in) and flag are not used by the renderer here.
        ''' </summary>
        Public Shared Function getImages(doc As Document, SpaceId As ObjectId, ents As List(Of Entity), ImgSize As System.Drawing.Size,
                                         BackgroundColor As System.Drawing.Color, flag As Boolean) As Dictionary(Of Entity, System.Drawing.Bitmap)
            Dim RetVal As New Dictionary(Of Entity, System.Drawing.Bitmap)
            If ents Is Nothing Then Return RetVal
            For Each ent As Entity In ents
                If ent Is Nothing OrElse RetVal.ContainsKey(ent) Then Continue For
                Dim MinPt As New Point3d
                Dim MaxPt As New Point3d
                If Not TORTERIOAcTools.getObjectExtents(ent, MinPt, MaxPt) Then Continue For
                Dim Vw As New Autodesk.AutoCAD.GraphicsSystem.View
                Try
                    Vw.BackgroundColor = BackgroundColor
                    Vw.Add(ent)
                    Vw.ZoomExtents(MinPt, MaxPt)
                    RetVal.Add(ent, Vw.GetSnapshot(New System.Drawing.Rectangle(0, 0, ImgSize.Width, ImgSize.Height)))
                Finally
                    Vw.Dispose()
                End Try
            Next
            Return RetVal
        End Function

    End Class

End Namespace
