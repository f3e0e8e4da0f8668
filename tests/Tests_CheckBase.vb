Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Design
Imports Autodesk.AutoCAD.DatabaseServices
Imports TORTERIO.CBox
Imports TORTERIO.TORTERIOAcadConn
Imports Editors = TORTERIO.CBoxToolsCAD.CBoxTypeConverters

''' <summary>CheckBase's shared calls on a drawing, and the property grid's converters and editors.</summary>
Public Class Tests_CheckBase

    ''' <summary>
    ''' Layers 0, WALL, Wall_2 and DOOR differ only in case or suffix, to probe case-blind matching;
    ''' block B holds one circle; model space has one entity of each kind, and the last LINE sits on
    ''' WALL in paper space (67 = 1, layout "Sheet A"), so model-space selections must skip it.
    ''' </summary>
    Private Shared ReadOnly Plan As String = Dxf(
        "0|SECTION|2|TABLES|0|TABLE|2|LAYER", "0|LAYER|2|0|70|0", "0|LAYER|2|WALL|70|0", "0|LAYER|2|Wall_2|70|0", "0|LAYER|2|DOOR|70|0", "0|ENDTAB|0|ENDSEC",
        "0|SECTION|2|BLOCKS|0|BLOCK|8|0|2|B|70|0|10|0|20|0|0|CIRCLE|8|0|10|0|20|0|40|1|0|ENDBLK|0|ENDSEC",
        "0|SECTION|2|ENTITIES",
        "0|LINE|8|WALL|10|0|20|0|11|10|21|4",
        "0|LWPOLYLINE|8|wall|90|2|70|0|10|0|20|0|10|5|20|0",
        "0|HATCH|8|Wall_2|2|SOLID|70|1|91|1|92|1|93|2|72|1|10|0|20|0|11|1|21|0|72|1|10|1|20|0|11|0|21|0|75|0|76|1|98|0",
        "0|INSERT|8|DOOR|2|B|10|20|20|0",
        "0|CIRCLE|8|0|10|0|20|0|40|2",
        "0|XLINE|8|0|10|0|20|0|11|1|21|0",
        "0|LINE|8|WALL|67|1|410|Sheet A|10|0|20|0|11|1|21|1",
        "0|ENDSEC")

    ''' <summary>Runs a call on the open drawing's model space and commits.</summary>
    Private Shared Sub InModelSpace(dxfText As String, body As Action(Of Transaction, BlockTableRecord))
        ' Model space is opened read-only inside one transaction and the callback gets both; the
        ' commit runs only if the body returns without an exception.
        Dim db = Open(dxfText).Database
        Using tr = db.TransactionManager.StartTransaction
            body(tr, CType(tr.GetObject(TORTERIOAcTools.getModelSpaceID(db), OpenMode.ForRead), BlockTableRecord))
            tr.Commit()
        End Using
    End Sub

    Private Shared Function Names(ents As IEnumerable(Of Entity)) As String
        ' Joins "class name@layer" in the order the selection returned, so each assertion also
        ' checks the order.
        Return String.Join(",", ents.Select(Function(e) e.GetType.Name & "@" & e.Layer))
    End Function

    ''' <summary>
    ''' Builds an ObjectIdCollection from any ids, so a non-entity id such as the layer table's can
    ''' be mixed in.
    ''' </summary>
    Private Shared Function Ids(ParamArray values As ObjectId()) As ObjectIdCollection
        Dim RetVal As New ObjectIdCollection
        For Each id In values
            RetVal.Add(id)
        Next
        Return RetVal
    End Function

    <Fact>
    Public Sub Selections_ByLayerAndType()
        InModelSpace(Plan,
            Sub(tr, ms)
                ' Layer names here compare case-blind but without wildcards: "wall" gets WALL and
                ' wall, but not Wall_2 and not the paper-space line.
                Assert.Equal("Line@WALL,Polyline@wall", Names(CheckBase.GetElementsFromLayer(tr, ms, "wall")))
                ' Only the LWPOLYLINE, which loads as a Polyline, is returned; the LINE on the
                ' same layer is dropped by its type.
                Assert.Equal("Polyline@wall", Names(CheckBase.GetPolyFromLayer(tr, ms, "WALL")))
                ' This helper accepts wildcards, so "wall*" reaches Wall_2, and only the hatch
                ' there is of the asked type.
                Assert.Equal("Hatch@Wall_2", Names(CheckBase.GetHatchFromLayer(tr, ms, "wall*")))
                ' "?" stands for one character, so "d?or" matches DOOR.
                Assert.Equal("BlockReference@DOOR", Names(CheckBase.GetBlkFromLayer(tr, ms, "d?or")))
                ' The block name is matched case-blind, so "b" finds the insert of block B.
                Assert.Equal("BlockReference@DOOR", Names(CheckBase.GetBlkByName(tr, ms, "b")))
                ' The generic form keeps exactly the Line instances in model space.
                Assert.Equal("Line@WALL", Names(CheckBase.GetElements(Of Line)(tr, ms)))
                Dim curves As New List(Of Type) From {GetType(Curve)}
                ' With a type list and a layer list, the layer names compare exactly: "WALL" keeps
                ' the LINE but not the polyline on lowercase wall.
                Assert.Equal("Line@WALL", Names(CheckBase.GetElements(tr, ms, curves, New List(Of String) From {"WALL"})))
                ' The last flag inverts the layer list and gives the curves on layers other than
                ' exactly "WALL"; the XLINE on layer 0 is not among them.
                Assert.Equal("Polyline@wall,Circle@0", Names(CheckBase.GetElements(tr, ms, curves, New List(Of String) From {"WALL"}, False, True)))
                ' Inverted, an entity of any listed type stays out.
                Assert.Equal("BlockReference@DOOR", Names(CheckBase.GetElements(tr, ms, New List(Of Type) From {GetType(Curve), GetType(Hatch)}, New List(Of String) From {"Wall_2", "DOOR"}, True)))
                ' "w*" picks the entities on all three W layers case-blind; the second call then
                ' drops both WALL and wall and leaves the hatch on Wall_2.
                Assert.Equal("Hatch@Wall_2", Names(CheckBase.GetElementsNotOnLayer(CheckBase.GetElements(Of Entity)(tr, ms, "w*"), "wall")))
                ' This helper takes no wildcards, so "WALL*" is read as a literal name and finds
                ' nothing.
                Assert.Empty(CheckBase.GetElementsFromLayer(tr, ms, "WALL*"))
                ' A Nothing type list gives an empty result, not an exception.
                Assert.Empty(CheckBase.GetElements(tr, ms, Nothing))
            End Sub)
    End Sub

    <Fact>
    Public Sub NotByLayer_ListsEntitiesPerPropertyUnderLocalizedKeys()
        Dim drawing = Dxf("0|SECTION|2|ENTITIES", "0|LINE|5|A1|8|0|10|0|20|0|11|1|21|0",
            "0|LINE|5|A2|8|0|62|1|6|DASHED|10|0|20|0|11|1|21|0",
            "0|LINE|5|A3|8|0|62|0|6|ByBlock|370|-2|440|33554534|10|0|20|0|11|1|21|0",
            "0|LINE|5|A4|8|0|370|25|347|E|440|16777216|10|0|20|0|11|1|21|0",
            "0|ENDSEC|0|SECTION|2|OBJECTS|0|DICTIONARY|5|C|3|ACAD_MATERIAL|350|D",
            "0|DICTIONARY|5|D|330|C|3|Steel|350|E|0|MATERIAL|5|E|330|D|1|Steel|0|ENDSEC")
        InModelSpace(drawing,
            Sub(tr, ms)
                ' The result maps a localized property name to the entities that do not take that
                ' property from their layer; A1 sets none of them and appears in no list.
                Dim lists = CheckBase.GetElemenstsNotByLayer(tr, ms)
                ' Handles are printed in hex so they match the DXF handle text.
                Dim rows = lists.Select(Function(kv) kv.Key & "=" & String.Join(",", kv.Value.Select(Function(e) Hex(e.Handle.Value))))
                ' Keys come in a fixed order, and ByBlock counts as not ByLayer: A3 sets color 0
                ' and the ByBlock linetype and is listed for both; A4 appears under Material
                ' through its 347 reference to the Steel material.
                Assert.Equal({"Color=A2,A3", "Linetype=A2,A3", "Lineweight=A3,A4", "Transparency=A3,A4", "Material=A4"}, rows)
                ' The language code is a shared setting on CBoxBase, so from here on the same call
                ' returns German keys in the same order.
                CBoxBase.LanguageCodeShort = "DE"
                Assert.Equal({"Farbe", "Linientyp", "Linienstärke", "Transparenz", "Material"}, CheckBase.GetElemenstsNotByLayer(tr, ms).Keys)
            End Sub)
    End Sub

    <Fact>
    Public Sub LayersAndLayouts()
        Dim db = Open(Plan).Database
        Using tr = db.TransactionManager.StartTransaction
            ' Names come back in layer table order; with no filter every layer is listed.
            Assert.Equal({"0", "WALL", "Wall_2", "DOOR"}, CheckBase.LayersToList(tr, db))
            ' Wildcard patterns separated by "; " select the layers by pattern.
            Assert.Equal({"WALL", "Wall_2", "DOOR"}, CheckBase.LayersToList(tr, db, "W*; D*"))
            ' Exact names separated by "," come back in table order, not in filter order.
            Assert.Equal({"0", "DOOR"}, CheckBase.LayersToList(tr, db, "DOOR,0"))
            ' An exact name compares case-sensitively here, so "door" does not find DOOR.
            Assert.Empty(CheckBase.LayersToList(tr, db, "door"))
            ' Only the layout that holds the paper-space line is returned; the Model layout is not
            ' among the results.
            Assert.Equal({"Sheet A"}, CheckBase.GetLayouts(tr, db).Select(Function(l) l.LayoutName))
        End Using
    End Sub

    <Fact>
    Public Sub ScreenshotsAndLinks()
        Dim doc = Open(Plan)
        Dim link As String = Nothing
        Using tr = doc.Database.TransactionManager.StartTransaction
            Dim ms As BlockTableRecord = tr.GetObject(TORTERIOAcTools.getModelSpaceID(doc.Database), OpenMode.ForRead)
            ' This returns the LINE and then the polyline on lowercase wall.
            Dim walls = CheckBase.GetElementsFromLayer(tr, ms, "WALL")
            ' A screen capture of the CAD program's whole main window, in the asked or the default size.
            Assert.Equal(New Size(200, 100), CheckBase.TakeScreenshot(doc, walls(0), New Size(200, 100)).Size)
            ' Without a size argument the capture is 1000 x 1000.
            Assert.Equal(New Size(1000, 1000), CheckBase.TakeScreenshot(doc, walls(0)).Size)
            ' Previews: one per entity, keyed by the same instances, of the asked size and background.
            Dim shots = CheckBase.TakeScreenshots(doc, walls, New Size(200, 100), Color.Red)
            ' The keys are the same entity instances, in input order.
            Assert.Equal(walls, shots.Keys)
            Assert.Equal(New Size(200, 100), shots(walls(1)).Size)
            ' Pixel (10, 10) of a preview shows the asked background color.
            Assert.Equal(Color.Red.ToArgb, shots(walls(1)).GetPixel(10, 10).ToArgb)
            ' The id overload skips the layer table id and keys the single entity preview by its
            ' ObjectId.
            Assert.Equal({walls(1).ObjectId}, CheckBase.TakeScreenshots(doc, tr, Ids(walls(1).ObjectId, doc.Database.LayerTableId), New Size(20, 20), Color.White).Keys)
            ' A link to a named view of the entity's extents; a second call reuses the view.
            link = CheckBase.createHyperLink(tr, walls(0).ObjectId)
            Assert.Equal("file://" & doc.Name & "#CBOXLINK_" & walls(0).Handle.Value, link)
            ' A second call for the same entity returns the same link instead of creating a second
            ' view.
            Assert.Equal(link, CheckBase.createHyperLink(tr, walls(0).ObjectId))
            ' The commit keeps the new view, so the next transaction can read it back.
            tr.Commit()
        End Using
        Using tr = doc.Database.TransactionManager.StartTransaction
            Dim views As ViewTable = tr.GetObject(doc.Database.ViewTableId, OpenMode.ForRead)
            ' The view is looked up by the name after "#".
            Dim view As ViewTableRecord = tr.GetObject(views(link.Split("#"c)(1)), OpenMode.ForRead)
            ' The LINE runs from (0,0) to (10,4), so its extents give center (5,2), width 10 and
            ' height 4.
            Assert.Equal({5.0, 2.0, 10.0, 4.0}, {view.CenterPoint.X, view.CenterPoint.Y, view.Width, view.Height})
        End Using
    End Sub

    <Fact>
    Public Sub ScreenshotsAndLinks_WithoutExtentsOrEntity_GiveNothing()
        Dim doc = Open(Plan)
        Using tr = doc.Database.TransactionManager.StartTransaction
            ' The XLINE, the last entity on layer 0, has no extents.
            Dim xline = CheckBase.GetElementsFromLayer(tr, tr.GetObject(TORTERIOAcTools.getModelSpaceID(doc.Database), OpenMode.ForRead), "0").Last
            ' With no extents there is no picture, and the result is Nothing.
            Assert.Null(CheckBase.TakeScreenshot(doc, xline))
            ' A missing document also gives Nothing.
            Assert.Null(CheckBase.TakeScreenshot(Nothing, xline))
            ' The list overloads give an empty dictionary both for no input and for entities
            ' without extents only, while the id overload gives Nothing when no entity id yields a
            ' picture.
            Assert.Empty(CheckBase.TakeScreenshots(doc, New List(Of Entity), New Size(10, 10), Color.White))
            Assert.Empty(CheckBase.TakeScreenshots(doc, {xline}.ToList, New Size(10, 10), Color.White))
            Assert.Null(CheckBase.TakeScreenshots(doc, tr, Ids(xline.ObjectId, doc.Database.LayerTableId), New Size(10, 10), Color.White))
            ' An empty string comes back both for an entity without extents and for an id that is
            ' not an entity.
            Assert.Equal("", CheckBase.createHyperLink(tr, xline.ObjectId))
            Assert.Equal("", CheckBase.createHyperLink(tr, doc.Database.LayerTableId))
        End Using
    End Sub

    ''' <summary>The property grid's context for one property of a check.</summary>
    Private Class GridContext
        Implements ITypeDescriptorContext
        ''' <summary>
        ''' Instance is the check object whose property the converter or editor works on.
        ''' </summary>
        Public ReadOnly Property Instance As Object Implements ITypeDescriptorContext.Instance
        Public ReadOnly Property PropertyDescriptor As PropertyDescriptor Implements ITypeDescriptorContext.PropertyDescriptor
        Public ReadOnly Property Container As IContainer Implements ITypeDescriptorContext.Container
        Sub New(check As Object, propertyName As String)
            Instance = check
            ' The descriptor is found by property name, and the converter and editor of that
            ' property are read through it.
            PropertyDescriptor = TypeDescriptor.GetProperties(check)(propertyName)
        End Sub
        ''' <summary>
        ''' Every change is allowed.
        ''' </summary>
        Public Function OnComponentChanging() As Boolean Implements ITypeDescriptorContext.OnComponentChanging
            Return True
        End Function
        Public Sub OnComponentChanged() Implements ITypeDescriptorContext.OnComponentChanged
        End Sub
        ''' <summary>
        ''' No services are offered, so converters and editors must work without any host service.
        ''' </summary>
        Public Function GetService(serviceType As Type) As Object Implements IServiceProvider.GetService
            Return Nothing
        End Function
    End Class

    <Fact>
    Public Sub Converters_ShowCaptionsInEnglishAndGerman_AndStoreCodes()
        Reset()
        ' The converter of ReportGroupBy is taken from the property's descriptor, the way a
        ' property grid gets it.
        Dim grouping = New GridContext(New AcScriptObjects_DWGSTRUCTURE_EntityList, "ReportGroupBy").PropertyDescriptor.Converter
        Dim byLayer = New GridContext(New AcScriptObjects_NotByLayer, "PropertyCheck").PropertyDescriptor.Converter
        ' Exclusive standard values mean the grid offers only the drop-down list, not free text.
        Assert.True(grouping.GetStandardValuesExclusive AndAlso byLayer.GetStandardValuesExclusive)
        Assert.Contains("Layer+Object", grouping.GetStandardValues.Cast(Of String))
        ' Stored codes are shown as captions, and captions convert back to codes.
        Assert.Equal("by Layername and by Objecttype", grouping.ConvertToString("Layer+Object"))
        Assert.Equal("Object+Layer", grouping.ConvertFromString("by Objecttype and by Layername"))
        Assert.Equal("Color", byLayer.ConvertToString("Color"))
        Assert.Equal("all", byLayer.ConvertFromString("all"))
        ' The converters read the shared language on each call, so the same instances now give
        ' German.
        CBoxBase.LanguageCodeShort = "DE"
        Assert.Equal("nur Summe", grouping.ConvertToString("summary"))
        Assert.Equal("Layer", grouping.ConvertFromString("nach Layername"))
        Assert.Equal("Farbe", byLayer.ConvertToString("Color"))
        ' The German caption "alle" maps back to the code "all".
        Assert.Equal("all", byLayer.ConvertFromString("alle"))
        ' A caption of the other language, or an unknown code, gives "".
        Assert.Equal("", byLayer.ConvertFromString("all"))
        ' An unknown code also gives "".
        Assert.Equal("", grouping.ConvertToString("Layer+Entity"))
        Dim tables = New GridContext(New AcScriptObjects_DWGSTRUCTURE_DwgDefinitionsList, "SymbTableRecordName").PropertyDescriptor.Converter
        ' The table list offers 13 entries, REG-APPS among them.
        Assert.Equal(13, tables.GetStandardValues.Count)
        Assert.Contains("REG-APPS", tables.GetStandardValues.Cast(Of String))
    End Sub

    <Fact>
    Public Sub Editors_AreModal_AndHandBackThePropertysType()
        Dim area = New GridContext(New AcScriptObjects_CheckByArea, "AreaMIN")
        Dim filter = New GridContext(New AcScriptObjects_DWGSTRUCTURE_DwgDefinitionsList, "IncludeFilterStr")
        ' AreaMIN uses the plain text editor.
        Dim textEditor = CType(area.PropertyDescriptor.GetEditor(GetType(UITypeEditor)), Editors.FTextEditor)
        Dim listEditor = CType(filter.PropertyDescriptor.GetEditor(GetType(UITypeEditor)), Editors.FTextEditor_Separator1)
        ' Edit text is turned into the property's own type, so "12" becomes the Double 12.0.
        Assert.Equal(12.0, textEditor.FromEditText(area, "12"))
        ' A Double 0 shows as "0".
        Assert.Equal("0", textEditor.ToEditText(area, 0.0))
        ' Edit text is split into lines, blank lines are dropped and spaces trimmed, then the
        ' parts are joined with ";": "A", "", " B* ", "C" gives "A;B*;C".
        Assert.Equal("A;B*;C", listEditor.FromEditText(filter, "A" & vbCrLf & vbCrLf & " B* " & vbLf & "C"))
        ' The other way round, the ";" entries are trimmed and put one per line.
        Assert.Equal("A" & vbCrLf & "B*" & vbCrLf & "C", listEditor.ToEditText(filter, "A; B*;C"))
        Dim editors = {New GridContext(New AcScriptObjects_CreateReport, "ReportFileName"), New GridContext(New AcScriptObjects_CreateReport, "TemplateFileName"),
                       New GridContext(New AcScriptObjects_DwgStructureCompare01, "TemplateFullFileName"), area, filter}.
            Select(Function(c) CType(c.PropertyDescriptor.GetEditor(GetType(UITypeEditor)), UITypeEditor))
        ' The two report file names and the template name get file pickers: one for creating a
        ' DOCX, one for opening a DOCX and one for opening a DWG.
        Assert.Equal({GetType(Editors.FileSelectTypeEditor_DOCX_CREATE), GetType(Editors.FileSelectTypeEditor_DOCX_OPEN), GetType(Editors.FileSelectTypeEditor_DWG_OPEN)},
                     editors.Take(3).Select(Function(e) e.GetType))
        ' Every editor, the text ones included, opens as a modal dialog.
        Assert.All(editors, Sub(e) Assert.Equal(UITypeEditorEditStyle.Modal, e.GetEditStyle(Nothing)))
    End Sub

End Class
