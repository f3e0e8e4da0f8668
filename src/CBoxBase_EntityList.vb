' Collects drawing objects for a check, groups them and turns the groups into a report table. A
' derived class supplies matchesToList, and the property-grid settings supply the selection
' filters and the report layout. The getEntsToList overloads select objects, which may be by
' layer, type or block name, by a filter ResultBuffer that getSSgetFilter can build from
' LISP-style text, or from a given set of ids. Each object that matchesToList accepts is wrapped
' as a myCheckItem snapshot. getGroupedList then buckets these items by the key that ReportGroupBy
' selects, and createReportDataset writes one row per bucket, taking its values from the bucket's
' first item. The expected order is select, then group, then report, all inside one caller-owned
' transaction.
Imports System.ComponentModel
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOTools

''' <summary>
''' Base for serializable check boxes. Each public property below is a setting shown in a property
''' grid, and the helper methods read these settings when they select and report.
''' </summary>
<Serializable()>
Public MustInherit Class CBoxBase_EntityList
    Inherits TORTERIO.CBox.CBoxBase

    ''' <summary>
    ''' Layer wildcard list. Semicolons are turned into commas before selection. Empty means every
    ''' layer.
    ''' </summary>
    Private pLayerFilter As String = ""
    Private pObjectTypeFilter As String = ""
    ''' <summary>
    ''' Runtime-only type filter. When it is not blank, it replaces ObjectTypeFilter completely in
    ''' both selection overloads.
    ''' </summary>
    Private pObjectTypeFilterOverride As String = ""
    Private pModelSpaceOnly As Boolean = True

    Private pReportHeader As String = ""
    Private pReportDesc As String = ""
    ''' <summary>
    ''' Holds one of the code values listed in ReportGroupingConverter.pValuesToUse, not the
    ''' localized label. getKey and createReportDataset both branch on these exact strings.
    ''' </summary>
    Private pReportGroupBy As String = "summary"
    Private pReportResultType As CheckResult.ReportResultType = CheckResult.ReportResultType.NONE
    ''' <summary>
    ''' A value of zero or less means no limit. In the code below, this setting only caps how many
    ''' groups get a screenshot.
    ''' </summary>
    Private pReportMaxDetailLines As Integer = 0
    Private pReportHandleWithLink As Boolean = False
    Private pReportScreenshot As Boolean = False
    ''' <summary>
    ''' Multiplied by 10 to give the square screenshot edge in pixels: the default 20 gives 200 x
    ''' 200.
    ''' </summary>
    Private pReportScreenshotSizePercent As Integer = 20
    Private pReportScreenshotContrastPercent As Integer = 100
    Private pReportScreenshotBrightnessPercent As Integer = 100

#Region "Abstract functions to be implemented within the real function - classes"


    ''' <summary>
    ''' Called once for every selected object that is valid, not erased and opened ForRead in the
    ''' caller's transaction. Returning True keeps the object as a myCheckItem, and returning False
    ''' drops it.
    ''' </summary>
    Public MustOverride Function matchesToList(ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, ByRef DBEnt As Autodesk.AutoCAD.DatabaseServices.DBObject) As Boolean

#End Region

#Region "Common functions"

    ''' <summary>
    ''' Snapshot of one accepted object. Id, hex handle, type and layer are read once in the
    ''' constructor, so grouping and reporting later need no transaction. Only the hyperlink and the
    ''' screenshot go back to the database.
    ''' </summary>
    Public Class myCheckItem
        Private pObjectID As Autodesk.AutoCAD.DatabaseServices.ObjectId = ObjectId.Null
        Private pObjectHandleStr As String = ""
        Private pObjectType As String = ""
        Private pObjectBlockname As String = ""
        Private pObjectLayer As String = ""
        Private pHyperLink As String = ""
        Private pScreenshot As System.Drawing.Bitmap = Nothing
        Private pColumnsAdded As Dictionary(Of String, Object) = Nothing

        Friend Sub New(ByRef TrAct As Transaction, ByRef Ent As DBObject)
            'Init pos Entity
            Me.pObjectID = Ent.ObjectId
            ' The handle value in hexadecimal, as AutoCAD shows handles: a handle of 255 becomes
            ' "FF". It fills the Handle column and the per-entity grouping keys.
            Me.pObjectHandleStr = Hex(Ent.Handle.Value)

            ' DXF class name of the object, for example LINE or INSERT. This is the same name the
            ' type filter (DXF code 0) matches against.
            Me.pObjectType = Ent.ObjectId.ObjectClass.DxfName
            ' Block definitions get the type "BLOCKDEF " plus their name. Grouping by object type
            ' therefore keeps each definition separate.
            If Me.pObjectType.ToUpper = "BLOCK_RECORD" Then
                Dim TmpBlkDef As BlockTableRecord = CType(Ent, BlockTableRecord)
                Me.pObjectBlockname = TmpBlkDef.Name
                Me.pObjectType = "BLOCKDEF " & Me.pObjectBlockname
            End If
            ' For block references, only the block name is stored here. The ObjectType property
            ' joins it on later, so the raw type stays "INSERT" for this comparison.
            If Me.pObjectType.ToUpper = "INSERT" Then
                Dim TmpBlkRef As BlockReference = CType(Ent, BlockReference)
                Me.pObjectBlockname = TmpBlkRef.Name
            End If

            ' Only entities have a layer. Non-entity objects such as block table records keep an
            ' empty layer, and so they group under an empty layer value.
            If TypeOf Ent Is Entity Then
                Dim TmpEnt As Entity = CType(Ent, Entity)
                Me.pObjectLayer = TmpEnt.Layer
            End If
        End Sub

        ''' <summary>
        ''' Stores the caller's dictionary reference itself. Its values prefix the grouping key, and
        ''' its keys become extra report columns. Changing the dictionary later therefore changes
        ''' this item too.
        ''' </summary>
        Friend Function addColumns(ByRef Columns As Dictionary(Of String, Object)) As Boolean
            Me.pColumnsAdded = Columns
        End Function


        Friend ReadOnly Property ObjectID As Autodesk.AutoCAD.DatabaseServices.ObjectId
            Get
                Return Me.pObjectID
            End Get
        End Property

        ''' <summary>
        ''' Inserts report as the type plus the block name: a reference to block DOOR yields
        ''' "INSERT: DOOR". Grouping by object therefore separates references by block.
        ''' </summary>
        Friend ReadOnly Property ObjectType As String
            Get
                Dim RetVal As String = Me.pObjectType
                If Me.pObjectType.ToUpper = "INSERT" Then RetVal &= ": " & Me.pObjectBlockname
                Return RetVal
            End Get
        End Property
        Friend ReadOnly Property Layer As String
            Get
                Return Me.pObjectLayer
            End Get
        End Property
        Friend ReadOnly Property Handle As String
            Get
                Return Me.pObjectHandleStr
            End Get
        End Property
        Friend ReadOnly Property ColumnsAdded As Dictionary(Of String, Object)
            Get
                Return Me.pColumnsAdded
            End Get
        End Property

        ''' <summary>
        ''' Takes a single-object screenshot with an edge of 10 times the percentage, then applies
        ''' contrast and brightness to it. If the id is not valid, it returns whatever was cached
        ''' before, which is Nothing if no screenshot was ever taken.
        ''' </summary>
        Friend Function getScreenshot(ByRef AcadDoc As Document, ByRef TrAct As Transaction,
                                       ByVal ScreenshotSizePercent As Integer,
                                       ByVal ContrastPercent As Integer, ByVal BrightnessPercent As Integer) As System.Drawing.Bitmap
            'Get a screenshot (shapes only)
            If Me.pObjectID.IsValid Then
                Dim sValue As Integer = 10 * ScreenshotSizePercent
                Dim screenShotSize As New System.Drawing.Size(sValue, sValue)
                Me.pScreenshot = CheckBase.TakeScreenshot(AcadDoc, CType(TrAct.GetObject(Me.pObjectID, OpenMode.ForRead), Entity), screenShotSize, False)
                ' When no image comes back, the contrast step is skipped and Nothing is returned.
                If Me.pScreenshot IsNot Nothing Then
                    Me.pScreenshot = setBitmapContrast(Me.pScreenshot, ContrastPercent, BrightnessPercent)

                End If
            End If
            Return Me.pScreenshot
        End Function


        ''' <summary>
        ''' Applies a GDI+ ColorMatrix that multiplies R, G and B by the contrast factor and adds
        ''' the brightness offset to each channel. Alpha stays unchanged.
        ''' </summary>
        Friend Function setBitmapContrast(ByRef SourceImg As System.Drawing.Bitmap,
                                          ContrastPercent As Integer,
                                          BrightnessPercent As Integer) As Drawing.Bitmap
            'AutoCad Default seams to be 100% for both contrast and brigthness - return if no change is needed
            Dim RetBMP As System.Drawing.Bitmap = SourceImg
            ' At 100/100 the same bitmap instance is returned, not a copy. Otherwise a new
            ' bitmap is drawn and SourceImg, which the callers replace with it, is disposed.
            If ContrastPercent <> 100 OrElse BrightnessPercent <> 100 Then
                'Min-/Max border
                If ContrastPercent < 10 Then ContrastPercent = 10
                ' Out-of-range inputs are clamped, not rejected. A contrast of 5 becomes 10
                ' (factor 0.1) and 250 becomes 200 (factor 2.0).
                If ContrastPercent > 200 Then ContrastPercent = 200
                If BrightnessPercent < 10 Then BrightnessPercent = 10
                If BrightnessPercent > 200 Then BrightnessPercent = 200

                'Compute new matrix
                Dim tFact As Single = ContrastPercent / 100
                ' Brightness becomes an additive offset in the 0..1 colour scale: 150 gives +0.5,
                ' so about half of full intensity is added, and 50 gives -0.5.
                Dim tVal As Single = (BrightnessPercent / 100) - 1
                ' Rows 0 to 2 scale the colour channels on the diagonal. Row 3 passes alpha
                ' through. Row 4 is the GDI+ translation row that carries the brightness offset.
                ' With contrast 120 and brightness 100, each channel is multiplied by 1.2 with no
                ' offset.
                Dim tArr()() As Single = {New Single() {tFact, 0, 0, 0, 0}, New Single() {0, tFact, 0, 0, 0}, New Single() {0, 0, tFact, 0, 0}, New Single() {0, 0, 0, 1, 0}, New Single() {tVal, tVal, tVal, 0, 1}}
                Dim contrastMatrix As New System.Drawing.Imaging.ColorMatrix(tArr)

                'Change matrix of bitmap (casted to graphics object)
                Dim RetGRA As System.Drawing.Bitmap = New Drawing.Bitmap(SourceImg.Width, SourceImg.Height)
                Dim rect As New System.Drawing.Rectangle(0, 0, SourceImg.Width, SourceImg.Height)
                Dim gr As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(RetGRA)
                Dim contrastAttributes As New System.Drawing.Imaging.ImageAttributes
                contrastAttributes.SetColorMatrix(contrastMatrix)
                ' Redraws the whole source 1:1 in pixel units into the new bitmap, so the colour
                ' matrix is applied to every pixel.
                gr.DrawImage(SourceImg, rect, 0, 0, SourceImg.Width, SourceImg.Height, Drawing.GraphicsUnit.Pixel, contrastAttributes)
                gr.Dispose()
                contrastAttributes.Dispose()
                ' The source must be disposed only after DrawImage has read it.
                SourceImg.Dispose()

                If RetGRA IsNot Nothing Then RetBMP = RetGRA
            End If
            Return RetBMP
        End Function

        ''' <summary>
        ''' Builds the hyperlink on first use and caches it on the item. An empty result is not
        ''' cached, so the next call tries again.
        ''' </summary>
        Friend Function getHyperLink(ByRef TrAct As Transaction) As String
            If Me.pHyperLink = "" AndAlso Me.pObjectID.IsValid Then
                'create Hyperlink
                Me.pHyperLink = CheckBase.createHyperLink(TrAct, Me.pObjectID)
            End If
            Return Me.pHyperLink
        End Function

        ''' <summary>
        ''' Builds the group key. Values of the added columns come first, each followed by "|||",
        ''' and then the parts chosen by GroupBy, upper-cased so that layers differing only in case
        ''' share a group. Example: column value OPEN, layer Walls, type LINE, "Layer+Object" gives
        ''' "OPEN|||WALLS|||LINE". The Entity variants append the handle, which makes every item its
        ''' own group.
        ''' </summary>
        Public Function getKey(ByVal GroupBy As String) As String
            'Create kex string out of parameters and inputs
            Dim RetVal As String = ""

            'add additional columns
            If Me.pColumnsAdded IsNot Nothing Then
                For Each currValue As Object In Me.pColumnsAdded.Values
                    RetVal &= currValue.ToString() & "|||"
                Next
            End If

            'Add normal colums
            Select Case GroupBy
                Case "Layer" : RetVal &= Me.Layer.ToUpper
                Case "Object" : RetVal &= Me.ObjectType.ToUpper
                Case "Layer+Object" : RetVal &= Me.Layer.ToUpper & "|||" & Me.ObjectType.ToUpper
                Case "Object+Layer" : RetVal &= Me.ObjectType.ToUpper & "|||" & Me.Layer.ToUpper
                Case "Layer+Object+Entity" : RetVal &= Me.Layer.ToUpper & "|||" & Me.ObjectType.ToUpper & "|||" & Me.Handle
                Case "Object+Layer+Entity" : RetVal &= Me.ObjectType.ToUpper & "|||" & Me.Layer.ToUpper & "|||" & Me.Handle
                ' "summary" appends one fixed word, so all items with equal added-column values
                ' fall into one group.
                Case "summary" : RetVal &= If(LanguageCodeShort.ToUpper.StartsWith("DE"), "SUMMARY", "SUMME")
                ' An unknown code replaces the whole key, including the added-column prefix, so
                ' every item lands in one shared group.
                Case Else : RetVal = "unkown Grouping"
            End Select
            ' Empty parts create doubled separators, for example a blank layer after column value
            ' X gives "X||||||LINE". The loop collapses these to "X|||LINE".
            Do While RetVal.Contains("||||||")
                RetVal = RetVal.Replace("||||||", "|||")
            Loop
            Return RetVal
        End Function


    End Class

    ''' <summary>
    ''' Buckets myCheckItems by their getKey string. The SortedList keeps the buckets ordered by key
    ''' with the default string comparer, and report rows follow that order.
    ''' </summary>
    Public Class myCheckItemsGrouped
        'Read a list of myCheckItems and group them
        Private tListAll As New Generic.SortedList(Of String, Generic.List(Of myCheckItem))

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The first item with a new key creates that bucket. Within a bucket, items keep the order
        ''' in which they were added, so the first item added is the one the report shows.
        ''' </summary>
        Public Sub addItem(ByRef Item As myCheckItem, ByVal GroupBy As String)
            'Add item to appropriate list
            Dim tKey As String = Item.getKey(GroupBy)
            If Not Me.tListAll.ContainsKey(tKey) Then
                'new Group
                Me.tListAll.Add(tKey, New Generic.List(Of myCheckItem))
            End If
            Me.tListAll(tKey).Add(Item)
        End Sub

        ''' <summary>
        ''' Returns the internal list itself, not a copy.
        ''' </summary>
        Public ReadOnly Property Groups As Generic.SortedList(Of String, Generic.List(Of myCheckItem))
            Get
                Return Me.tListAll
            End Get
        End Property
        Public ReadOnly Property GroupCount As Integer
            Get
                Dim RetVal As Integer = 0
                If Me.tListAll IsNot Nothing Then RetVal = Me.tListAll.Count
                Return RetVal
            End Get
        End Property

        ''' <summary>
        ''' Takes the added-column dictionary from the first item of the first bucket.
        ''' createReportDataset builds its extra columns from it.
        ''' </summary>
        Friend Function getAddedColumns() As Dictionary(Of String, Object)
            'assumption is that all entries have similar columns
            Dim RetVal As Dictionary(Of String, Object) = Nothing
            If Me.tListAll IsNot Nothing Then
                Dim tListItems As Generic.List(Of myCheckItem) = Me.tListAll.Values(0)
                If tListItems IsNot Nothing AndAlso tListItems.Count > 0 Then
                    Dim tCheckItem As myCheckItem = tListItems(0)
                    RetVal = tCheckItem.ColumnsAdded
                End If
            End If
            Return RetVal
        End Function

    End Class

    ''' <summary>
    ''' Maps stored code values to localized labels for the property grid. The three arrays are
    ''' aligned by index, so a new option needs an entry at the same position in all three, plus
    ''' matching cases in getKey and createReportDataset.
    ''' </summary>
    Public Class ReportGroupingConverter
        Inherits StringConverter
        Private pValuesToUse() As String = {"Layer", "Object", "Layer+Object", "Object+Layer", "Layer+Object+Entity", "Object+Layer+Entity", "summary"}
        Private pValuesToShowDE() As String = {"nach Layername", "nach Objekttyp", "nach Layername und Objekttyp", "nach Objekttyp und Layername", "jedes Element (Sort: Layer+Objekttyp)", "jedes Element (Sort: Objekttyp+Layer)", "nur Summe"}
        Private pValuesToShowEN() As String = {"by Layername", "by Objecttype", "by Layername and by Objecttype", "by Objecttype and by Layername", "Each Entity (Sort: Layer+Objecttype)", "Each Entity (Sort: Objecttype+Layer)", "Summary only"}
        Private pColl As Microsoft.VisualBasic.Collection

        Public Overrides Function GetStandardValuesSupported(context As ITypeDescriptorContext) As Boolean
            Return True
        End Function
        ''' <summary>
        ''' Exclusive, so the grid offers only a drop-down of the standard values and no free text.
        ''' </summary>
        Public Overrides Function GetStandardValuesExclusive(context As ITypeDescriptorContext) As Boolean
            Return True
        End Function
        ''' <summary>
        ''' Supplies the code values. The grid shows them through ConvertTo.
        ''' </summary>
        Public Overrides Function GetStandardValues(context As System.ComponentModel.ITypeDescriptorContext) As StandardValuesCollection
            Return New StandardValuesCollection(pValuesToUse)
        End Function
        ''' <summary>
        ''' Turns a label shown in the current UI language back into its code: under a German UI,
        ''' "nur Summe" becomes "summary". A label in the other language or any other text finds no
        ''' match and yields an empty string.
        ''' </summary>
        Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As System.Globalization.CultureInfo, value As Object) As Object
            'from user textbox to code-value
            Dim RetVal As String = ""
            Dim Found As Boolean = False

            Dim tValuesToSearch() As String = pValuesToShowEN
            ' The label set follows the current UI language, and the same test is used in
            ' ConvertTo. Both directions therefore always work on the same array.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then tValuesToSearch = pValuesToShowDE

            For i As Integer = pValuesToUse.GetLowerBound(0) To pValuesToUse.GetUpperBound(0)
                If tValuesToSearch(i) = CStr(value) Then
                    RetVal = pValuesToUse(i)
                    Found = True
                    Exit For
                End If
            Next

            Return RetVal
        End Function

        ''' <summary>
        ''' Turns a code into its label in the current language, whatever destinationType is. An
        ''' unknown code yields an empty string.
        ''' </summary>
        Public Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As System.Globalization.CultureInfo, value As Object, destinationType As Type) As Object
            'From code-value to user textbox
            Dim RetVal As String = ""
            Dim Found As Boolean = False

            For i As Integer = pValuesToUse.GetLowerBound(0) To pValuesToUse.GetUpperBound(0)
                If pValuesToUse(i) = CStr(value) Then
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        RetVal = pValuesToShowDE(i)
                    Else
                        RetVal = pValuesToShowEN(i)
                    End If
                    Found = True
                    Exit For
                End If
            Next

            Return RetVal
        End Function
    End Class


#End Region

    ''' <summary>
    ''' Wildcard layer list. The setter trims surrounding blanks, and the selection methods later
    ''' turn ';' into ','.
    ''' </summary>
    <Category("Function-Details: Filter Selection")>
    <ComponentModel.Editor(GetType(CBoxToolsCAD.CBoxTypeConverters.FTextEditor), GetType(System.Drawing.Design.UITypeEditor))>
    <Browsable(True)>
    <DisplayName("Layername-Filter")>
    <Description("This defines a filter for just specific layers for object-selection (wildchar allowed, multiple names to be separated with ';'). " & vbCrLf &
                 "Dieser Filter definiert bestimmte Layer, dessen Objekte zu prüfen sind (Wildchar zulässig, Mehrfachangaben mit Strichpunkt ';' getrennt).")>
    Public Overridable Property LayerFilter As String
        Get
            Return Me.pLayerFilter
        End Get
        Set(value As String)
            Me.pLayerFilter = value.Trim
        End Set
    End Property

    <Category("Function-Details: Filter Selection")>
    <ComponentModel.Editor(GetType(CBoxToolsCAD.CBoxTypeConverters.FTextEditor), GetType(System.Drawing.Design.UITypeEditor))>
    <Browsable(True)>
    <DisplayName("ObjectType-Filter")>
    <Description("This defines a filter for just specific object-types (e.g. INSERT,*LINE*) for object-selection (wildchar allowed, multiple names to be separated with ';'). " & vbCrLf &
                 "Dieser Filter definiert bestimmte Objekttypen (z.B. INSERT,*LINE*), dessen Objekte zu prüfen sind (Wildchar zulässig, Mehrfachangaben mit Strichpunkt ';' getrennt).")>
    Public Overridable Property ObjectTypeFilter As String
        Get
            Return Me.pObjectTypeFilter
        End Get
        Set(value As String)
            Me.pObjectTypeFilter = value.Trim
        End Set
    End Property

    ''' <summary>
    ''' Not shown in the grid and not written to XML. Code sets it at run time, and when it is not
    ''' blank, selection uses it instead of ObjectTypeFilter.
    ''' </summary>
    <Xml.Serialization.XmlIgnore>
    <Category("Function-Details: Filter Selection")>
    <ComponentModel.Editor(GetType(CBoxToolsCAD.CBoxTypeConverters.FTextEditor), GetType(System.Drawing.Design.UITypeEditor))>
    <Browsable(False)>
    <DisplayName("internal use only: ObjectType-Filter-OVerride")>
    <Description("This defines a filter for just specific object-types (e.g. INSERT,*LINE*) for object-selection (wildchar allowed, multiple names to be separated with ';'). " & vbCrLf &
                 "Dieser Filter definiert bestimmte Objekttypen (z.B. INSERT,*LINE*), dessen Objekte zu prüfen sind (Wildchar zulässig, Mehrfachangaben mit Strichpunkt ';' getrennt).")>
    Public Overridable Property ObjectTypeFilterOverride As String
        Get
            Return Me.pObjectTypeFilterOverride
        End Get
        Set(value As String)
            Me.pObjectTypeFilterOverride = value.Trim
        End Set
    End Property

    ''' <summary>
    ''' When True, selection is limited to model space: the first overload passes the flag to the
    ''' selection helper, and the filter overload adds a layout-name condition "Model".
    ''' </summary>
    <Category("Function-Details: Filter Selection")>
    <Browsable(True)>
    <DisplayName("Modelspace only")>
    <ComponentModel.DefaultValue(True)>
    <Description("Only objects in model-space" & vbCrLf &
                 "Nur Objekte im Modellbereich")>
    Public Overridable Property ModelspaceOnly As Boolean
        Get
            Return Me.pModelSpaceOnly
        End Get
        Set(value As Boolean)
            Me.pModelSpaceOnly = value
        End Set
    End Property


    'Report-Config
    <Category("Function-Details: Report")>
    <Browsable(True)>
    <DisplayName("Report-Header")>
    <Description("Report Header for this type of check (if empty then function-name will be used)." & vbCrLf &
                 "Bericht-Überschrift (wenn leer wird Funktions-Name verwendet).")>
    Public Overridable Property ReportHeader As String
        Get
            Return Me.pReportHeader
        End Get
        Set(value As String)
            Me.pReportHeader = value
        End Set
    End Property

    ''' <summary>
    ''' Description text for the report section.
    ''' </summary>
    <Category("Function-Details: Report")>
    <Browsable(True)>
    <DisplayName("Report-Description")>
    <Description("Report decsription for this type of check (if empty then function-description will be used)." & vbCrLf &
                 "Bericht-Überschrift (wenn leer wird Funktions-Beschreibung verwendet).")>
    Public Overridable Property ReportDesc As String
        Get
            Return Me.pReportDesc
        End Get
        Set(value As String)
            Me.pReportDesc = value
        End Set
    End Property

    ''' <summary>
    ''' Holds a code value. The converter shows it as a localized label and turns the chosen label
    ''' back into the code.
    ''' </summary>
    <Category("Function-Details: Report")>
    <Browsable(True)>
    <DisplayName("Report-GroupBy")>
    <Description("Report grouping/sorting (by Layername, by Objecttype, both or summary only)." & vbCrLf &
                 "Bericht-Gruppierung/Reihenfolge (nach Layername, Objekttyp, Layer+Objekttyp oder nur Summe).")>
    <TypeConverter(GetType(ReportGroupingConverter))>
    <ComponentModel.DefaultValue("summary")>
    Public Overridable Property ReportGroupBy As String
        Get
            Return Me.pReportGroupBy
        End Get
        Set(value As String)
            Me.pReportGroupBy = value
        End Set
    End Property

    <Category("Function-Details: Report")>
    <Browsable(True)>
    <DisplayName("Report-result-type")>
    <Description("Type of result in Report / Art des Ergebnisses im Bericht")>
    Public Overridable Property ReportResultType As CheckResult.ReportResultType
        Get
            Return Me.pReportResultType
        End Get
        Set(value As CheckResult.ReportResultType)
            Me.pReportResultType = value
        End Set
    End Property

    ''' <summary>
    ''' Zero or less means no limit. createReportDataset uses this to cap how many groups get a
    ''' screenshot.
    ''' </summary>
    <Category("Function-Details: Report")>
    <Browsable(True)>
    <DisplayName("Max Number of Lines")>
    <Description("Maximum number of detail-lines in report, value <= 0 means 'report all lines'." & vbCrLf &
                 "Maximale Anzahl der auszugebenden Zeilen, Werte <= 0 steht für 'alle Zeilen ausgeben'.")>
    <ComponentModel.DefaultValue(0)>
    Public Overridable Property ReportMaxDetailLines As Integer
        Get
            Return Me.pReportMaxDetailLines
        End Get
        Set(value As Integer)
            Me.pReportMaxDetailLines = value
        End Set
    End Property

    ''' <summary>
    ''' When True, createReportDataset adds a Lnk_Handle column filled from getHyperLink.
    ''' </summary>
    <Category("Function-Details: Report")>
    <Browsable(True)>
    <DisplayName("Hyperlink create")>
    <Description("If named views should be created for hyperlinks." & vbCrLf &
                 "Bestimmt, ob Hyperlinks mit benannten Ansichten erstellt werden sollen.")>
    <ComponentModel.DefaultValue(False)>
    Public Overridable Property ReportHandleWithLink As Boolean
        Get
            Return Me.pReportHandleWithLink
        End Get
        Set(value As Boolean)
            Me.pReportHandleWithLink = value
        End Set
    End Property
    ''' <summary>
    ''' Screenshots are taken only of the first item in each group, and only if the document-level
    ''' override does not disable them.
    ''' </summary>
    <Category("Function-Details: Report")>
    <Browsable(True)>
    <DisplayName("Screenshot create")>
    <Description("If a screenshot should be created from the first object (if available)." & vbCrLf &
                 "Bestimmt, ob ein Screenshot vom ersten Element generiert und ausgegeben werden soll.")>
    <ComponentModel.DefaultValue(False)>
    Public Overridable Property ReportScreenshot As Boolean
        Get
            Return Me.pReportScreenshot
        End Get
        Set(value As Boolean)
            Me.pReportScreenshot = value
        End Set
    End Property

    ''' <summary>
    ''' Values of zero or less are ignored and the previous size stays.
    ''' </summary>
    <Category("Function-Details: Report")>
    <Browsable(True)>
    <DisplayName("Screenshot Size %")>
    <Description("Screenshot Size in percent." & vbCrLf &
                 "Screenshot Größe in %.")>
    <ComponentModel.DefaultValue(20)>
    Public Overridable Property ReportScreenshotSizePercent As Integer
        Get
            Return Me.pReportScreenshotSizePercent
        End Get
        Set(value As Integer)
            If value > 0 Then Me.pReportScreenshotSizePercent = value
        End Set
    End Property

    ''' <summary>
    ''' Values outside 10..200 are ignored silently and the previous value stays. setBitmapContrast
    ''' clamps to the same range again.
    ''' </summary>
    <Category("Function-Details: Report")>
    <Browsable(True)>
    <DisplayName("Screenshot Contrast %")>
    <Description("Screenshot Contrast in % (10% - 200%)." & vbCrLf &
                 "Screenshot Kontrast in % (10% - 200%.")>
    <ComponentModel.DefaultValue(100)>
    Public Overridable Property ReportScreenshotContrastPercent As Integer
        Get
            Return Me.pReportScreenshotContrastPercent
        End Get
        Set(value As Integer)
            If value >= 10 AndAlso value <= 200 Then Me.pReportScreenshotContrastPercent = value
        End Set
    End Property
    ''' <summary>
    ''' Same 10..200 rule as contrast. 100 means the image is left unchanged.
    ''' </summary>
    <Category("Function-Details: Report")>
    <Browsable(True)>
    <DisplayName("Screenshot Brightness %")>
    <Description("Screenshot Brightness in % (10% - 200%)." & vbCrLf &
                 "Screenshot Helligkeit in % (10% - 200%.")>
    <ComponentModel.DefaultValue(100)>
    Public Overridable Property ReportScreenshotBrightnessPercent As Integer
        Get
            Return Me.pReportScreenshotBrightnessPercent
        End Get
        Set(value As Integer)
            If value >= 10 AndAlso value <= 200 Then Me.pReportScreenshotBrightnessPercent = value
        End Set
    End Property

    'End Report-Config

    Friend Function getEntsToList(ByRef AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document, ByRef TrAct As Transaction, Optional ByVal BlockNames As String = "") As Generic.List(Of myCheckItem)
        'Get a list of all entities matching my basic asumption (Layer and Entitiy-Names)
        Dim RetVal As Generic.List(Of myCheckItem) = Nothing

        ' Selects by the grid filters through the selection helpers. Semicolons become commas
        ' because AutoCAD wildcard lists are comma-separated, so "A;B*" becomes "A,B*". Block
        ' names, when given, switch from a type selection to a block-name selection. Any exception
        ' is reported in the UI language, and Nothing is returned.
        Try

            'Get basic assumptions (Layer and ObjectType)
            Dim ITMLayer As String = Me.LayerFilter.Trim.Replace(";", ",")
            ' A blank filter becomes "*" so the helper matches everything.
            If String.IsNullOrWhiteSpace(ITMLayer) Then ITMLayer = "*"
            Dim ITMObjectType As String = Me.ObjectTypeFilter.Trim.Replace(";", ",")
            If String.IsNullOrWhiteSpace(ITMObjectType) Then ITMObjectType = "*"
            Dim ITMObjectTypeOVR As String = Me.ObjectTypeFilterOverride.Trim.Replace(";", ",")
            ' The runtime override wins over the grid's type filter.
            If Not String.IsNullOrWhiteSpace(ITMObjectTypeOVR) Then ITMObjectType = ITMObjectTypeOVR

            Dim tSelSet As SelectionSet
            ' With block names given, the block-name helper is used and the object-type filter is
            ' not passed on.
            If String.IsNullOrWhiteSpace(BlockNames) Then
                'NO Block - check objecttype
                tSelSet = TORTERIOAcTools.getSelectionSet_ByObjectType(AcadDoc.Editor, ITMObjectType, ITMLayer, Me.ModelspaceOnly, False, "")
            Else
                Dim ITMBlockName As String = BlockNames.Trim.Replace(";", ",")
                tSelSet = TORTERIOAcTools.getSelectionSet_ByBlockNames(AcadDoc.Editor, ITMBlockName, ITMLayer, Me.ModelspaceOnly, False, "")
            End If

            ' Hands the set to the SelectionSet overload, which applies matchesToList.
            RetVal = getEntsToList(AcadDoc, TrAct, tSelSet)


        Catch ex As Exception

            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Fehler bei Geometrieselektion.", ex, TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
            Else
                TORTERIOMessaging.MessageAdd2("Error while selecting objects.", ex, TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
            End If

        End Try


        Return RetVal
    End Function

    Friend Function getEntsToList(ByRef AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document, ByRef TrAct As Transaction,
                                  FilterResBuf As ResultBuffer, Optional ByVal BlockNames As String = "") As Generic.List(Of myCheckItem)
        'Get a list of all entities matching my basic asumption (Layer and Entitiy-Names)
        Dim RetVal As Generic.List(Of myCheckItem) = Nothing

        ' Builds a SelectAll filter in which the optional caller buffer comes first, followed by
        ' the layer, type, block name and model-space conditions. AutoCAD combines listed
        ' conditions with AND. A supplied FilterResBuf is appended to in place, so the caller's
        ' buffer grows with each call.
        Try
            'Get basic assumptions (Layer and ObjectType)
            'SSGET Filter
            Dim tResBuf As ResultBuffer = Nothing
            If FilterResBuf IsNot Nothing Then
                tResBuf = FilterResBuf
            Else
                tResBuf = New Autodesk.AutoCAD.DatabaseServices.ResultBuffer
            End If

            Dim SelFilter_layer As String = Me.LayerFilter.Trim.Replace(";", ",")
            If Not String.IsNullOrWhiteSpace(SelFilter_layer) Then
                ' DXF group 8 is the layer name. A comma list matches any of the listed layers.
                tResBuf.Add(New Autodesk.AutoCAD.DatabaseServices.TypedValue(CInt(Autodesk.AutoCAD.DatabaseServices.DxfCode.LayerName), SelFilter_layer))
            End If

            Dim SelFilter_ObjectType As String = Me.ObjectTypeFilter.Trim.Replace(";", ",")
            If String.IsNullOrWhiteSpace(SelFilter_ObjectType) Then
                SelFilter_ObjectType = "*"
            End If
            Dim SelFilter_ObjectTypeOVR As String = Me.ObjectTypeFilterOverride.Trim.Replace(";", ",")
            If Not String.IsNullOrWhiteSpace(SelFilter_ObjectTypeOVR) Then
                SelFilter_ObjectType = SelFilter_ObjectTypeOVR
            End If
            ' "*" would match every type, so no type condition is added and the filter stays
            ' shorter.
            If SelFilter_ObjectType <> "*" AndAlso SelFilter_ObjectType <> "" Then
                tResBuf.Add(New Autodesk.AutoCAD.DatabaseServices.TypedValue(CInt(Autodesk.AutoCAD.DatabaseServices.DxfCode.Start), SelFilter_ObjectType))
            End If

            Dim SelFilter_BlockName As String = BlockNames.Trim.Replace(";", ",")
            If Not String.IsNullOrWhiteSpace(SelFilter_BlockName) Then
                ' DXF group 2 is the block name, which limits the selection to references of those
                ' blocks.
                tResBuf.Add(New Autodesk.AutoCAD.DatabaseServices.TypedValue(CInt(Autodesk.AutoCAD.DatabaseServices.DxfCode.BlockName), SelFilter_BlockName))
            End If

            If Me.pModelSpaceOnly Then
                ' DXF group 410 is the layout name, and "Model" limits the selection to model
                ' space.
                tResBuf.Add(New Autodesk.AutoCAD.DatabaseServices.TypedValue(CInt(Autodesk.AutoCAD.DatabaseServices.DxfCode.LayoutName), "Model"))
            End If


            Dim tSelfilter As SelectionFilter = New SelectionFilter(tResBuf.AsArray)
            ' SelectAll searches the whole drawing without prompting the user. When nothing
            ' matches, the status is not OK and the method returns Nothing.
            Dim SelResult As PromptSelectionResult = AcadDoc.Editor.SelectAll(tSelfilter)
            If Not SelResult Is Nothing AndAlso SelResult.Status = PromptStatus.OK Then
                'Select by type from AutoCAD with filter to ssget - so no check for entity-type in enum is needed
                RetVal = getEntsToList(AcadDoc, TrAct, SelResult.Value)
            Else
                RetVal = Nothing
            End If


        Catch ex As Exception

            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Fehler bei Geometrieselektion.", ex, TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
            Else
                TORTERIOMessaging.MessageAdd2("Error while selecting objects.", ex, TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
            End If

        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' An empty or missing selection set gives Nothing instead of an empty list.
    ''' </summary>
    Friend Function getEntsToList(ByRef AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document, ByRef TrAct As Transaction, ByRef SelSet As SelectionSet) As Generic.List(Of myCheckItem)
        'Add result of type to list
        Dim RetVal As Generic.List(Of myCheckItem) = Nothing
        If SelSet IsNot Nothing AndAlso SelSet.GetObjectIds.Length > 0 Then
            RetVal = getEntsToList(AcadDoc, TrAct, SelSet.GetObjectIds)
        End If
        Return RetVal
    End Function

    ''' <summary>
    ''' Opens each valid, non-erased id ForRead in the caller's transaction and keeps only those
    ''' accepted by matchesToList. Ids are processed in the order given.
    ''' </summary>
    Friend Function getEntsToList(ByRef AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document, ByRef TrAct As Transaction, ByRef ObjIDs() As ObjectId) As Generic.List(Of myCheckItem)
        'Add result of entity-array to list (matching to this Box
        Dim RetVal As Generic.List(Of myCheckItem) = Nothing
        If ObjIDs IsNot Nothing AndAlso ObjIDs.Length > 0 Then
            RetVal = New Generic.List(Of myCheckItem)
            For Each oid As ObjectId In ObjIDs
                If oid.IsValid AndAlso (Not oid.IsErased) Then
                    Dim Ent As DBObject = TrAct.GetObject(oid, OpenMode.ForRead)
                    If Ent IsNot Nothing AndAlso matchesToList(TrAct, Ent) Then
                        'Add to List
                        RetVal.Add(New myCheckItem(TrAct, Ent))
                    End If
                End If
            Next
            ' No accepted object gives Nothing, not an empty list, so callers must test for
            ' Nothing before grouping.
            If RetVal.Count <= 0 Then RetVal = Nothing
        End If
        Return RetVal
    End Function
    ''' <summary>
    ''' Same steps as the array overload, for an ObjectIdCollection. No match also gives Nothing
    ''' here.
    ''' </summary>
    Friend Function getEntsToList(ByRef AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document, ByRef TrAct As Transaction, ByRef ObjIDs As ObjectIdCollection) As Generic.List(Of myCheckItem)
        'Add result of entity-array to list (matching to this Box
        Dim RetVal As Generic.List(Of myCheckItem) = Nothing
        If ObjIDs IsNot Nothing AndAlso ObjIDs.Count > 0 Then
            RetVal = New Generic.List(Of myCheckItem)
            For Each oid As ObjectId In ObjIDs
                If oid.IsValid AndAlso (Not oid.IsErased) Then
                    Dim Ent As DBObject = TrAct.GetObject(oid, OpenMode.ForRead)
                    If Ent IsNot Nothing AndAlso matchesToList(TrAct, Ent) Then
                        'Add to List
                        RetVal.Add(New myCheckItem(TrAct, Ent))
                    End If
                End If
            Next
            If RetVal.Count <= 0 Then RetVal = Nothing
        End If
        Return RetVal
    End Function

    ''' <summary>
    ''' Groups every item under the key chosen by ReportGroupBy. EntList must not be Nothing, and
    ''' getEntsToList returns Nothing when nothing matched.
    ''' </summary>
    Friend Function getGroupedList(ByRef AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document, ByRef TrAct As Transaction, ByRef EntList As Generic.List(Of myCheckItem)) As myCheckItemsGrouped
        'Group entity-list data by GroupBy-Parameter (Layer, Object, Layer+Objetc)
        Dim RetVal As New myCheckItemsGrouped
        For Each tEntItem As myCheckItem In EntList
            RetVal.addItem(tEntItem, Me.ReportGroupBy)
        Next
        Return RetVal
    End Function

    ''' <summary>
    ''' Parses LISP ssget filter text made of consecutive groups such as (0 . "LINE")(8 . "WALLS").
    ''' Each group becomes one TypedValue whose code is the part TORTERIO_StringPart returns for
    ''' index 0 and separator space. The rest, with the dotted-pair dot removed, is the value.
    ''' Block-name conditions are then widened to cover anonymous references.
    ''' </summary>
    Friend Shared Function getSSgetFilter(ByRef AcadDocDB As Database, ByVal SSGetFilterSTR As String) As ResultBuffer
        'Convert SSGet-String to LISP-Filter Resultbuffer
        Dim RetVal As Autodesk.AutoCAD.DatabaseServices.ResultBuffer = Nothing
        Dim LispRes As Autodesk.AutoCAD.DatabaseServices.ResultBuffer = New Autodesk.AutoCAD.DatabaseServices.ResultBuffer
        Dim tStr As String = SSGetFilterSTR.Trim
        Dim HasInsertFilter As Boolean = False

        'get sets ((Group SpaceSeparated))
        Do While tStr.Length > 0
            Dim IsQuoted As Boolean = False
            Dim HasSubSet As Boolean = False
            'search bracket start
            Do Until tStr.StartsWith("(") OrElse tStr.Length <= 0
                tStr = Mid(tStr, 2)
            Loop
            'got bracket start and has characters left
            If tStr.Length > 0 Then
                Dim tGroupStr As String = ""
                'Non-Quoted and no subset start and is not (end of string and end of group) -- loop until end of group or string
                tStr = Mid(tStr, 2)
                ' A closing bracket inside quotes does not end the group, so a value like "A)B"
                ' stays whole. A nested opening bracket also keeps reading until its own closing
                ' bracket.
                Do While (IsQuoted OrElse HasSubSet OrElse
                          (Not tStr.StartsWith(")"))) AndAlso tStr.Length > 0
                    Dim tVal As String = Left(tStr, 1)
                    If tVal = """" Then IsQuoted = Not IsQuoted
                    If tVal = "(" Then HasSubSet = True
                    If tVal = ")" Then HasSubSet = False
                    If tVal <> "" Then tGroupStr &= tVal
                    tStr = Mid(tStr, 2)
                Loop
                'Got a group at least find code of Group and convert depending on size and correct typevalue depending to code
                Dim cdTypeKey As String = TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart(tGroupStr, 0, " ")
                ' For "0 . "LINE"" the key is 0 and the rest is ". "LINE"". The loop below strips
                ' the leading dot, which leaves the quoted text.
                Dim cdTypeVal As String = Mid(tGroupStr, cdTypeKey.Length + 1).Trim
                Do While cdTypeVal.StartsWith(".")
                    cdTypeVal = Mid(cdTypeVal, 2).Trim
                Loop
                'Convert typeval
                If cdTypeVal.StartsWith("""") AndAlso cdTypeVal.EndsWith("""") Then
                    cdTypeVal = Mid(cdTypeVal, 2, cdTypeVal.Length - 2)
                    Dim tValue As New Autodesk.AutoCAD.DatabaseServices.TypedValue(Convert.ToInt32(cdTypeKey), cdTypeVal)
                    If tValue.TypeCode = CInt(DxfCode.BlockName) Then HasInsertFilter = True
                    LispRes.Add(tValue)
                Else
                    ' An unquoted value is a number as in LISP: Integer without a decimal point, else Double.
                    Dim tInt As Integer, tNum As Double
                    Dim tObj As Object = cdTypeVal
                    ' "1" becomes Integer 1 and "2.5" becomes Double 2.5, parsed with invariant
                    ' culture so a dot is always the decimal mark. Text that parses as neither
                    ' stays a string.
                    If Integer.TryParse(cdTypeVal, tInt) Then
                        tObj = tInt
                    ElseIf Double.TryParse(cdTypeVal, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, tNum) Then
                        tObj = tNum
                    End If
                    Dim tValue As New Autodesk.AutoCAD.DatabaseServices.TypedValue(Convert.ToInt32(cdTypeKey), tObj)
                    If tValue.TypeCode = CInt(DxfCode.BlockName) Then HasInsertFilter = True
                    LispRes.Add(tValue)
                End If

                tStr = tStr.Trim
                ' Drops the closing bracket or brackets of the group just read, so the next pass
                ' starts at the following group.
                Do While tStr.StartsWith(")")
                    tStr = Mid(tStr, 2)
                Loop
            Else
                'was last group - end of string
            End If
        Loop

        'Convert if insert-filter needed (replace name $ with *INSERT,`$???)
        If HasInsertFilter Then
            ' For each block-name condition, looks up existing references. Each anonymous
            ' reference, one whose name starts with '*', is added as a literal name, with the
            ' backquote escaping the wildcard character. Example: DOOR with an anonymous reference
            ' named *U12 becomes "DOOR,`*U12". Other conditions are copied unchanged.
            RetVal = New ResultBuffer()
            Dim IOTrans As Transaction = Nothing
            Try
                Dim BlockName As String
                For Each tCode As TypedValue In LispRes
                    If tCode.TypeCode = DxfCode.BlockName Then
                        BlockName = tCode.Value.ToString
                        'Check BlockName-FIlter
                        If IOTrans Is Nothing Then IOTrans = AcadDocDB.TransactionManager.StartTransaction
                        Dim tOIDCol As ObjectIdCollection = TORTERIOAcTools.getBlockRefsByName(IOTrans, AcadDocDB, tCode.Value.ToString)
                        If tOIDCol IsNot Nothing AndAlso tOIDCol.Count > 0 Then
                            'Got insert entities - are there any wildchars
                            For Each tInsertOID As ObjectId In tOIDCol
                                Dim tInsertEnt As BlockReference = CType(IOTrans.GetObject(tInsertOID, OpenMode.ForRead), BlockReference)
                                If tInsertEnt.Name.StartsWith("*") Then
                                    'Is an anonym Block!!!
                                    'Add an additional insert-Filter
                                    BlockName &= ",`" & tInsertEnt.Name
                                End If
                            Next
                        End If
                        ' The widened pattern replaces the original condition at the same
                        ' position, so the order of conditions is kept.
                        tCode = New Autodesk.AutoCAD.DatabaseServices.TypedValue(CInt(Autodesk.AutoCAD.DatabaseServices.DxfCode.BlockName), BlockName)
                    End If
                    RetVal.Add(tCode)
                Next
            Catch ex As Exception
            Finally
                If IOTrans IsNot Nothing Then
                    IOTrans.Dispose()
                    IOTrans = Nothing
                End If
            End Try
        Else
            RetVal = LispRes
        End If

        'Is there any szntax error in original string left?
        If tStr.Trim.Length > 0 Then
            Throw New Exception("Syntax error in LISP-FilterString")
        End If

        Return RetVal
    End Function

    ''' <summary>
    ''' Builds a table with one row per group. The columns are the added columns, then the layer and
    ''' type columns chosen by ReportGroupBy, then Count and Handle, then the optional Lnk_Handle
    ''' and Screenshot. Row values come from each group's first item. Document-level overrides can
    ''' turn screenshots off or set their background colour.
    ''' </summary>
    Public Function createReportDataset(ByRef AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document, ByRef TrAct As Transaction, ByRef GroupedEnts As myCheckItemsGrouped) As Data.DataTable
        'Create a dataset for output reporting - [Access from Check-Function (Copy) or WriteReport]
        Dim RetVal As New Data.DataTable("")

        'Do we want a screenshot and what bg-color
        Dim processScreenshot As Boolean = Me.ReportScreenshot
        If WriteDoc.Overrides_ScreenshotCreationDisable Then processScreenshot = False
        Dim bgColor As System.Drawing.Color = System.Drawing.Color.White 'create with white if nothing else is defined
        If WriteDoc.Overrides_ScreenshotBackgroundColor_DoOverwrite Then bgColor = WriteDoc.Overrides_ScreenshotBackGroundColor

        'Additional columns?
        Dim AddedColumns As Generic.Dictionary(Of String, Object) = GroupedEnts.getAddedColumns()
        If AddedColumns IsNot Nothing Then
            For Each currColumn As Generic.KeyValuePair(Of String, Object) In AddedColumns
                ' Each column type is the runtime type of the value in the first item's
                ' dictionary, so the other items must hold values of the same type for their rows.
                RetVal.Columns.Add(currColumn.Key, currColumn.Value.GetType)
            Next
        End If

        'Setup columns
        Dim ColObjecttype As Data.DataColumn = Nothing
        Dim ColLayer As Data.DataColumn = Nothing

        ' "summary" and any unknown code add neither the layer nor the type column, which leaves
        ' only Count and Handle plus the optional columns.
        Select Case Me.ReportGroupBy
            Case "Layer"
                ColLayer = RetVal.Columns.Add("Layer", GetType(String))
            Case "Object"
                ColObjecttype = RetVal.Columns.Add("Objecttype", GetType(String))
            Case "Layer+Object", "Layer+Object+Entity"
                ColLayer = RetVal.Columns.Add("Layer", GetType(String))
                ColObjecttype = RetVal.Columns.Add("Objecttype", GetType(String))
            Case "Object+Layer", "Object+Layer+Entity"
                ColObjecttype = RetVal.Columns.Add("Objecttype", GetType(String))
                ColLayer = RetVal.Columns.Add("Layer", GetType(String))
        End Select

        Dim ColCount As Data.DataColumn = RetVal.Columns.Add("Count", GetType(Integer))
        Dim ColHandle As Data.DataColumn = RetVal.Columns.Add("Handle", GetType(String))
        Dim ColLnkHandle As Data.DataColumn = Nothing
        If Me.ReportHandleWithLink Then
            ColLnkHandle = RetVal.Columns.Add("Lnk_Handle", GetType(String))
        End If
        Dim ColScreenshot As Data.DataColumn = Nothing
        If processScreenshot Then
            ColScreenshot = RetVal.Columns.Add("Screenshot", GetType(System.Drawing.Bitmap))
        End If

        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            If ColObjecttype IsNot Nothing Then ColObjecttype.Caption = "Objekttyp"
            If ColLayer IsNot Nothing Then ColLayer.Caption = "Layer"
            ColCount.Caption = "Anzahl"
            ColHandle.Caption = "Handle"
            If Me.ReportHandleWithLink Then
                ColLnkHandle.Caption = "Link"
            End If
            If processScreenshot Then
                ColScreenshot.Caption = "Screenshot"
            End If
        Else
            If ColObjecttype IsNot Nothing Then ColObjecttype.Caption = "Objecttype"
            If ColLayer IsNot Nothing Then ColLayer.Caption = "Layer"
            ColCount.Caption = "Count"
            ColHandle.Caption = "Handle"
            If Me.ReportHandleWithLink Then
                ColLnkHandle.Caption = "Link"
            End If
            If processScreenshot Then
                ColScreenshot.Caption = "Screenshot"
            End If
        End If

        'collect objects for screenshots - limited to the max number of detail lines
        Dim tScreenShotIDs As New ObjectIdCollection
        ' Only the first item of each group is captured, in group order, up to the line limit.
        ' With a limit of 3 and ten groups, three ids are collected.
        If processScreenshot Then
            Dim tMaxDetailLines As Integer = Me.ReportMaxDetailLines
            If tMaxDetailLines <= 0 Then tMaxDetailLines = Int32.MaxValue
            Dim LineCounter As Integer = 0
            For Each EntList As Generic.List(Of myCheckItem) In GroupedEnts.Groups.Values
                LineCounter += 1
                If LineCounter <= tMaxDetailLines Then
                    Dim CurrItm As myCheckItem = EntList(0)
                    tScreenShotIDs.Add(CurrItm.ObjectID)
                Else
                    Exit For
                End If
            Next
        End If

        'Get screenshot - done at one time for larger numbers of screnshots
        Dim sValue As Integer = 10 * Me.ReportScreenshotSizePercent
        Dim screenShotSize As New System.Drawing.Size(sValue, sValue)

        ' All screenshots are taken in one batch call, and the result is keyed by object id for
        ' the row loop below.
        Dim tScreenshotList As Generic.Dictionary(Of ObjectId, System.Drawing.Bitmap) = CheckBase.TakeScreenshots(AcadDoc, TrAct, tScreenShotIDs, screenShotSize, bgColor)

        'Add lines
        For Each EntList As Generic.List(Of myCheckItem) In GroupedEnts.Groups.Values
            Dim NewRow As Data.DataRow = RetVal.NewRow

            'Add first ItemValues
            Dim tFirstItem As myCheckItem = EntList(0)
            If AddedColumns IsNot Nothing Then
                For Each currColumn As Generic.KeyValuePair(Of String, Object) In AddedColumns
                    NewRow(currColumn.Key) = tFirstItem.ColumnsAdded(currColumn.Key)
                Next
            End If
            If ColObjecttype IsNot Nothing Then NewRow("Objecttype") = tFirstItem.ObjectType
            If ColLayer IsNot Nothing Then NewRow("Layer") = tFirstItem.Layer
            ' Count is the size of the group, while Handle, Layer and Objecttype describe its
            ' first item only.
            NewRow("Count") = EntList.Count
            NewRow("Handle") = tFirstItem.Handle
            If Me.ReportHandleWithLink Then
                NewRow("Lnk_Handle") = tFirstItem.getHyperLink(TrAct)
            End If

            ' Groups beyond the screenshot limit, or ids with no image, leave the Screenshot cell
            ' empty.
            If processScreenshot AndAlso tScreenshotList IsNot Nothing AndAlso tScreenshotList.ContainsKey(tFirstItem.ObjectID) Then
                Dim tScreenShot As System.Drawing.Bitmap = tScreenshotList(tFirstItem.ObjectID)
                ' setBitmapContrast returns the same bitmap at 100/100. Otherwise it disposes the
                ' dictionary's bitmap and returns a new one, and only that new bitmap should be
                ' used afterwards.
                tScreenShot = tFirstItem.setBitmapContrast(tScreenShot, Me.ReportScreenshotContrastPercent, Me.ReportScreenshotBrightnessPercent)
                NewRow("Screenshot") = tScreenShot
            End If

            RetVal.Rows.Add(NewRow)
        Next

        ' A table with no rows is disposed and Nothing is returned, so callers test for Nothing
        ' instead of for zero rows.
        If RetVal IsNot Nothing AndAlso RetVal.Rows.Count <= 0 Then
            'No Rows - no teable
            RetVal.Dispose()
            RetVal = Nothing
        End If


        Return RetVal
    End Function

End Class
