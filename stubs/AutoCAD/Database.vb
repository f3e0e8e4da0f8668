' Stand-in for the CAD program's managed API (not the real one): the drawing database held in
' memory (objects, ids, transactions, symbol tables, dictionaries and layouts). A drawing is
' read from an ASCII DXF file (see DxfReader.vb); nothing is written back.
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
        ForNotify = 2
    End Enum

    Public Enum FileOpenMode
        OpenForReadAndAllShare = 3
    End Enum

    ''' <summary>DXF group codes (values are the group numbers).</summary>
    Public Enum DxfCode
        Start = 0
        BlockName = 2
        LayerName = 8
        LayoutName = 410
    End Enum

    Public Enum LineWeight
        ByLineWeightDefault = -3
        ByBlock = -2
        ByLayer = -1
        LineWeight000 = 0
        LineWeight005 = 5
        LineWeight009 = 9
        LineWeight013 = 13
        LineWeight015 = 15
        LineWeight018 = 18
        LineWeight020 = 20
        LineWeight025 = 25
        LineWeight030 = 30
        LineWeight035 = 35
        LineWeight040 = 40
        LineWeight050 = 50
        LineWeight053 = 53
        LineWeight060 = 60
        LineWeight070 = 70
        LineWeight080 = 80
        LineWeight090 = 90
        LineWeight100 = 100
        LineWeight106 = 106
        LineWeight120 = 120
        LineWeight140 = 140
        LineWeight158 = 158
        LineWeight200 = 200
        LineWeight211 = 211
    End Enum

    Public Enum AnnotativeStates
        NotApplicable = 0
        [True] = 1
        [False] = 2
    End Enum

    Public Enum PaperOrientationStates
        NotApplicable = 0
        [True] = 1
        [False] = 2
    End Enum

    Public Enum TextHorizontalMode
        TextLeft = 0
        TextCenter = 1
        TextRight = 2
        TextAlign = 3
        TextMid = 4
        TextFit = 5
    End Enum

    Public Enum TextVerticalMode
        TextBase = 0
        TextBottom = 1
        TextVerticalMid = 2
        TextTop = 3
    End Enum

    Public Enum HatchStyle
        Normal = 0
        Outer = 1
        Ignore = 2
    End Enum

    ''' <summary>One DXF group (code and value as written in the file).</summary>
    Friend Structure DxfPair
        Friend ReadOnly Code As Integer
        Friend ReadOnly Value As String
        Friend Sub New(code As Integer, value As String)
            Me.Code = code : Me.Value = value
        End Sub
    End Structure

    ''' <summary>A drawing database.</summary>
    Public Class Database
        Implements IDisposable

        Friend ReadOnly Blocks As New BlockTable
        Friend ReadOnly Layers As New LayerTable
        Friend ReadOnly Linetypes As New LinetypeTable
        Friend ReadOnly Styles As New TextStyleTable
        Friend ReadOnly DimStyles As New DimStyleTable
        Friend ReadOnly RegApps As New RegAppTable
        Friend ReadOnly Ucss As New UcsTable
        Friend ReadOnly Views As New ViewTable
        Friend NamedDict As DBDictionary
        Friend NextHandle As Long = 1
        ''' <summary>Objects added since the last commit (removed again when a transaction aborts).</summary>
        Friend ReadOnly Added As New List(Of DBObject)

        ''' <summary>
        ''' The noDocument argument is ignored. When buildDefaultDrawing is False, the tables still
        ''' exist but hold no records until a drawing is read, much as AutoCAD leaves a database
        ''' empty for ReadDwgFile to fill.
        ''' </summary>
        Public Sub New(buildDefaultDrawing As Boolean, noDocument As Boolean)
            For Each t As SymbolTable In Tables()
                Register(t)
            Next
            If buildDefaultDrawing Then EnsureDefaults(True)
        End Sub

        Friend Function Tables() As SymbolTable()
            Return New SymbolTable() {Blocks, Layers, Linetypes, Styles, DimStyles, RegApps, Ucss, Views}
        End Function

        ''' <summary>Reads the drawing from an ASCII DXF file.</summary>
        Public Sub ReadDwgFile(fileName As String, mode As FileOpenMode, allowCPConversion As Boolean, password As String)
            _Filename = fileName
            DxfReader.Read(Me, fileName)
        End Sub

        ''' <summary>
        ''' This does nothing in this stub because ReadDwgFile has already read the whole file into
        ''' memory. In AutoCAD, CloseInput loads any objects still on disk and releases the file.
        ''' </summary>
        Public Sub CloseInput(closeInput As Boolean)
        End Sub

        ''' <summary>
        ''' This does nothing in this stub, since no native database is held. AutoCAD's Dispose
        ''' frees the unmanaged database.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Public ReadOnly Property TransactionManager As New TransactionManager(Me)
        Public ReadOnly Property Filename As String = ""
        ''' <summary>Linear unit precision ($LUPREC, default 4).</summary>
        Public ReadOnly Property Luprec As Integer
            Get
                Return LuprecValue
            End Get
        End Property
        Friend LuprecValue As Integer = 4

        Public ReadOnly Property BlockTableId As ObjectId
            Get
                Return Blocks.ObjectId
            End Get
        End Property
        Public ReadOnly Property LayerTableId As ObjectId
            Get
                Return Layers.ObjectId
            End Get
        End Property
        Public ReadOnly Property LinetypeTableId As ObjectId
            Get
                Return Linetypes.ObjectId
            End Get
        End Property
        Public ReadOnly Property TextStyleTableId As ObjectId
            Get
                Return Styles.ObjectId
            End Get
        End Property
        Public ReadOnly Property DimStyleTableId As ObjectId
            Get
                Return DimStyles.ObjectId
            End Get
        End Property
        Public ReadOnly Property RegAppTableId As ObjectId
            Get
                Return RegApps.ObjectId
            End Get
        End Property
        Public ReadOnly Property UcsTableId As ObjectId
            Get
                Return Ucss.ObjectId
            End Get
        End Property
        Public ReadOnly Property ViewTableId As ObjectId
            Get
                Return Views.ObjectId
            End Get
        End Property
        Public ReadOnly Property LayoutDictionaryId As ObjectId
            Get
                Return NamedId("ACAD_LAYOUT")
            End Get
        End Property
        Public ReadOnly Property GroupDictionaryId As ObjectId
            Get
                Return NamedId("ACAD_GROUP")
            End Get
        End Property
        Public ReadOnly Property MaterialDictionaryId As ObjectId
            Get
                Return NamedId("ACAD_MATERIAL")
            End Get
        End Property
        Public ReadOnly Property MLeaderStyleDictionaryId As ObjectId
            Get
                Return NamedId("ACAD_MLEADERSTYLE")
            End Get
        End Property
        Public ReadOnly Property MLStyleDictionaryId As ObjectId
            Get
                Return NamedId("ACAD_MLINESTYLE")
            End Get
        End Property

        Private Function NamedId(key As String) As ObjectId
            Dim o = If(NamedDict Is Nothing, Nothing, NamedDict.Find(key))
            Return If(o Is Nothing, ObjectId.Null, o.ObjectId)
        End Function

        ''' <summary>Puts an object into this database and gives it a handle if it has none.</summary>
        Friend Sub Register(o As DBObject)
            o.Db = Me
            If o.HandleValue = 0 Then o.HandleValue = NextHandle
            NextHandle = Math.Max(NextHandle, o.HandleValue + 1)
        End Sub

        Friend Function NewObject(Of T As DBObject)(o As T, dxfName As String, owner As DBObject) As T
            o.Dxf = dxfName : o.Owner = owner
            Register(o)
            Return o
        End Function

        Friend Function ModelSpace() As BlockTableRecord
            Return CType(Blocks.Find("*Model_Space"), BlockTableRecord)
        End Function

        ''' <summary>Adds what every drawing has: layer 0, the three linetypes, style and dimension style Standard,
        ''' the ACAD application, model and paper space with their layouts, and the standard dictionaries.</summary>
        Friend Sub EnsureDefaults(withLayouts As Boolean)
            If Not Layers.Has("0") Then Layers.AddNew(Of LayerTableRecord)("LAYER", "0", New DxfPair(62, "7"), New DxfPair(6, "Continuous"))
            For Each n In {"ByBlock", "ByLayer", "Continuous"}
                If Not Linetypes.Has(n) Then Linetypes.AddNew(Of LinetypeTableRecord)("LTYPE", n)
            Next
            If Not Styles.Has("Standard") Then Styles.AddNew(Of TextStyleTableRecord)("STYLE", "Standard", New DxfPair(3, "txt"))
            If Not DimStyles.Has("Standard") Then DimStyles.AddNew(Of DimStyleTableRecord)("DIMSTYLE", "Standard")
            If Not RegApps.Has("ACAD") Then RegApps.AddNew(Of RegAppTableRecord)("APPID", "ACAD")
            If ModelSpace() Is Nothing Then Blocks.AddNew(Of BlockTableRecord)("BLOCK_RECORD", "*Model_Space")
            If Not Blocks.Has("*Paper_Space") Then Blocks.AddNew(Of BlockTableRecord)("BLOCK_RECORD", "*Paper_Space")
            If NamedDict Is Nothing Then NamedDict = NewObject(New DBDictionary, "DICTIONARY", Nothing)
            Dim std = Sub(key As String, type As String, names As String())
                          Dim d = TryCast(NamedDict.Find(key), DBDictionary)
                          If d IsNot Nothing Then Return
                          d = NewObject(New DBDictionary, "DICTIONARY", NamedDict)
                          NamedDict.Entries.Add(New KeyValuePair(Of String, DBObject)(key, d))
                          For Each n In names
                              d.Entries.Add(New KeyValuePair(Of String, DBObject)(n, NewObject(New DBObject, type, d)))
                          Next
                      End Sub
            std("ACAD_GROUP", "GROUP", {})
            std("ACAD_LAYOUT", "LAYOUT", {})
            std("ACAD_MATERIAL", "MATERIAL", {"ByBlock", "ByLayer", "Global"})
            std("ACAD_MLEADERSTYLE", "MLEADERSTYLE", {"Standard"})
            std("ACAD_MLINESTYLE", "MLINESTYLE", {"Standard"})
            If Not withLayouts Then Return
            ' every layout record gets its layout: "Model", then "Layout1", "Layout2", ...
            Dim layouts = CType(NamedDict.Find("ACAD_LAYOUT"), DBDictionary)
            Dim count = layouts.Entries.Count
            For Each r As BlockTableRecord In Blocks.Records
                If r.IsLayout AndAlso r.LayoutObj Is Nothing Then
                    Dim isModel = r.Name.Equals("*Model_Space", StringComparison.OrdinalIgnoreCase)
                    Dim name = If(isModel, "Model", "Layout" & (count + If(layouts.Find("Model") Is Nothing, 1, 0)).ToString)
                    While layouts.Find(name) IsNot Nothing
                        count += 1 : name = "Layout" & count.ToString
                    End While
                    AddLayout(r, name)
                    count += 1
                End If
            Next
        End Sub

        ''' <summary>Creates the layout object of a layout record and enters it in the layout dictionary.</summary>
        Friend Function AddLayout(r As BlockTableRecord, name As String) As Layout
            Dim layouts = CType(NamedDict.Find("ACAD_LAYOUT"), DBDictionary)
            Dim lo = NewObject(New Layout, "LAYOUT", layouts)
            lo.G.Add(New DxfPair(1, name))
            lo.G.Add(New DxfPair(71, (layouts.Entries.Count + 1).ToString))
            lo.Btr = r : r.LayoutObj = lo
            layouts.Entries.Add(New KeyValuePair(Of String, DBObject)(name, lo))
            Return lo
        End Function

        ''' <summary>The layout records in tab order (model space first).</summary>
        Friend Function LayoutRecords() As List(Of BlockTableRecord)
            Return Blocks.Records.OfType(Of BlockTableRecord).Where(Function(r) r.IsLayout AndAlso Not r.Erased).
                OrderBy(Function(r) r.Name.ToUpperInvariant <> "*MODEL_SPACE").ThenBy(Function(r) If(r.LayoutObj Is Nothing, 0, r.LayoutObj.GI(71, 0))).ToList
        End Function
    End Class

    Public Class TransactionManager
        Private ReadOnly db As Database

        Friend Sub New(db As Database)
            Me.db = db
        End Sub

        ''' <summary>
        ''' Every transaction shares the database's single Added list. Committing any transaction,
        ''' including a nested one, therefore empties what an outer transaction would take back on
        ''' abort. In AutoCAD, aborting an outer transaction also undoes the work of the nested
        ''' ones.
        ''' </summary>
        Public Function StartTransaction() As Transaction
            Return New Transaction(db)
        End Function
    End Class

    ''' <summary>A transaction. Objects are always the same instances; an abort (Dispose without Commit)
    ''' takes back the records that were added in it.</summary>
    Public Class Transaction
        Implements IDisposable
        Private ReadOnly db As Database
        Private done As Boolean

        Friend Sub New(db As Database)
            Me.db = db
        End Sub

        ''' <summary>
        ''' The mode is ignored, so an object asked for ForWrite stays not write-enabled until
        ''' UpgradeOpen is called, unlike AutoCAD. Bad ids raise .NET ArgumentException and
        ''' InvalidOperationException with the status text as the message, where AutoCAD throws
        ''' Autodesk.AutoCAD.Runtime.Exception carrying an ErrorStatus.
        ''' </summary>
        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            If Not id.IsValid Then Throw New ArgumentException("eNullObjectId")
            If id.IsErased Then Throw New InvalidOperationException("eWasErased")
            Return id.Obj
        End Function

        ''' <summary>
        ''' This has an empty body, so calling it does not tie the object to this transaction. An
        ''' abort takes back only what SymbolTable.Add put in the database's Added list, whereas
        ''' AutoCAD erases every object handed to this method when the transaction aborts.
        ''' </summary>
        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
        End Sub

        Public Sub Commit()
            db.Added.Clear()
            done = True
        End Sub

        ''' <summary>
        ''' On an abort, only records added through SymbolTable.Add since the last commit are
        ''' removed and marked erased. Any change made to an existing object stays, while AutoCAD's
        ''' abort undoes all modifications made in the transaction.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If Not done Then
                For Each o In db.Added
                    Dim t = TryCast(o.Owner, SymbolTable)
                    If t IsNot Nothing Then t.Records.Remove(CType(o, SymbolTableRecord))
                    o.Erased = True
                Next
                db.Added.Clear()
            End If
            done = True
        End Sub
    End Class

    ''' <summary>Identifies an object of a database.</summary>
    Public Structure ObjectId
        Friend ReadOnly Obj As DBObject

        Friend Sub New(o As DBObject)
            Obj = o
        End Sub

        Public Shared ReadOnly Property Null As ObjectId
            Get
                Return New ObjectId
            End Get
        End Property

        Public ReadOnly Property IsValid As Boolean
            Get
                Return Obj IsNot Nothing AndAlso Obj.Db IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property IsErased As Boolean
            Get
                Return Obj IsNot Nothing AndAlso Obj.Erased
            End Get
        End Property

        Public ReadOnly Property ObjectClass As Runtime.RXClass
            Get
                Return If(Obj Is Nothing, Nothing, New Runtime.RXClass(Obj.Dxf))
            End Get
        End Property

        Public ReadOnly Property Database As Database
            Get
                Return If(Obj Is Nothing, Nothing, Obj.Db)
            End Get
        End Property

        Public ReadOnly Property Handle As Handle
            Get
                Return New Handle(If(Obj Is Nothing, 0, Obj.HandleValue))
            End Get
        End Property

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is ObjectId AndAlso DirectCast(obj, ObjectId).Obj Is Me.Obj
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return If(Obj Is Nothing, 0, Obj.HandleValue.GetHashCode)
        End Function

        Public Shared Operator =(a As ObjectId, b As ObjectId) As Boolean
            Return a.Obj Is b.Obj
        End Operator

        Public Shared Operator <>(a As ObjectId, b As ObjectId) As Boolean
            Return a.Obj IsNot b.Obj
        End Operator
    End Structure

    Public Structure Handle
        Public ReadOnly Property Value As Long

        Friend Sub New(value As Long)
            Me.Value = value
        End Sub
    End Structure

    Public Class ObjectIdCollection
        Implements IEnumerable
        Private ReadOnly items As New List(Of ObjectId)

        Public Sub New()
        End Sub

        Friend Sub New(ids As IEnumerable(Of ObjectId))
            items.AddRange(ids)
        End Sub

        Public Function Add(value As ObjectId) As Integer
            items.Add(value)
            Return items.Count - 1
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return items.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return items.GetEnumerator
        End Function
    End Class

    Public Class DBObjectCollection
        Implements IEnumerable
        Private ReadOnly items As New List(Of DBObject)

        Public Function Add(value As DBObject) As Integer
            items.Add(value)
            Return items.Count - 1
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As DBObject
            Get
                Return items(index)
            End Get
        End Property

        Public Sub RemoveAt(index As Integer)
            items.RemoveAt(index)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return items.GetEnumerator
        End Function
    End Class

    ''' <summary>A group code with its value (filters, xdata).</summary>
    Public Structure TypedValue
        Public ReadOnly Property TypeCode As Short
        Public ReadOnly Property Value As Object

        Public Sub New(typeCode As Integer, value As Object)
            Me.TypeCode = CShort(typeCode) : Me.Value = value
        End Sub
    End Structure

    Public Class ResultBuffer
        Implements IEnumerable, IDisposable
        Private ReadOnly items As New List(Of TypedValue)

        Public Sub New()
        End Sub

        ''' <summary>Nothing to free: the stand-in holds no native memory.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Public Sub Add(value As TypedValue)
            items.Add(value)
        End Sub

        Public Function AsArray() As TypedValue()
            Return items.ToArray
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return items.GetEnumerator
        End Function
    End Class

    ''' <summary>A world-axis-aligned box.</summary>
    Public Structure Extents3d
        Public ReadOnly Property MinPoint As Point3d
        Public ReadOnly Property MaxPoint As Point3d

        Public Sub New(min As Point3d, max As Point3d)
            MinPoint = min : MaxPoint = max
        End Sub

        Public Shared Operator =(a As Extents3d, b As Extents3d) As Boolean
            Return a.MinPoint = b.MinPoint AndAlso a.MaxPoint = b.MaxPoint
        End Operator

        Public Shared Operator <>(a As Extents3d, b As Extents3d) As Boolean
            Return Not a = b
        End Operator
    End Structure

    ''' <summary>Base of every object in a database. It keeps its DXF groups (without xdata) and its xdata.</summary>
    Public Class DBObject
        Implements IDisposable
        Friend Db As Database
        Friend HandleValue As Long
        Friend Owner As DBObject
        Friend Dxf As String = ""
        Friend G As New List(Of DxfPair)
        Friend XD As New List(Of DxfPair)
        Friend XDict As DBDictionary
        Friend Erased As Boolean
        Private writeEnabled As Boolean

        Friend Sub New()
        End Sub

        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return If(Db Is Nothing, ObjectId.Null, New ObjectId(Me))
            End Get
        End Property

        Public ReadOnly Property Handle As Handle
            Get
                Return New Handle(HandleValue)
            End Get
        End Property

        Public ReadOnly Property Database As Database
            Get
                Return Db
            End Get
        End Property

        Public ReadOnly Property OwnerId As ObjectId
            Get
                Return If(Owner Is Nothing, ObjectId.Null, Owner.ObjectId)
            End Get
        End Property

        Public ReadOnly Property IsErased As Boolean
            Get
                Return Erased
            End Get
        End Property

        Public ReadOnly Property IsAProxy As Boolean
            Get
                Return Dxf.StartsWith("ACAD_PROXY", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        Public ReadOnly Property IsWriteEnabled As Boolean
            Get
                Return writeEnabled
            End Get
        End Property

        Public Sub UpgradeOpen()
            writeEnabled = True
        End Sub

        ''' <summary>Nothing to free: the stand-in holds no native objects.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        ''' <summary>Extended data of all applications, each starting with (1001, name); Nothing when there is none.</summary>
        Public ReadOnly Property XData As ResultBuffer
            Get
                If XD.Count = 0 Then Return Nothing
                Dim rb As New ResultBuffer
                For i = 0 To XD.Count - 1
                    Dim p = XD(i), v As Object = p.Value
                    Select Case p.Code
                        Case 1010 To 1013
                            v = New Point3d(Num(p.Value), XNum(i, p.Code + 10), XNum(i, p.Code + 20))
                        Case 1020 To 1039
                            Continue For
                        Case 1040 To 1042
                            v = Num(p.Value)
                        Case 1070
                            v = CShort(Val(p.Value))
                        Case 1071
                            v = CInt(Val(p.Value))
                    End Select
                    rb.Add(New TypedValue(p.Code, v))
                Next
                Return rb
            End Get
        End Property

        Private Function XNum(i As Integer, code As Integer) As Double
            If i + 1 < XD.Count AndAlso XD(i + 1).Code = code Then Return Num(XD(i + 1).Value)
            If i + 2 < XD.Count AndAlso XD(i + 2).Code = code Then Return Num(XD(i + 2).Value)
            Return 0
        End Function

        ' ----- DXF group access (first occurrence) -----

        Friend Shared Function Num(s As String) As Double
            Dim d As Double
            Double.TryParse(s, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d)
            Return d
        End Function

        Friend Function GS(code As Integer, Optional def As String = Nothing) As String
            For Each p In G
                If p.Code = code Then Return p.Value
                If p.Code = 101 Then Exit For
            Next
            Return def
        End Function

        Friend Function HasGroup(code As Integer) As Boolean
            Return GS(code) IsNot Nothing
        End Function

        Friend Function GD(code As Integer, Optional def As Double = 0) As Double
            Dim v = GS(code)
            Return If(v Is Nothing, def, Num(v))
        End Function

        Friend Function GI(code As Integer, Optional def As Integer = 0) As Integer
            Dim v = GS(code)
            Return If(v Is Nothing, def, CInt(Num(v)))
        End Function

        Friend Function GP(code As Integer) As Point3d
            Return New Point3d(GD(code), GD(code + 10), GD(code + 20))
        End Function

        ''' <summary>The groups of one application's xdata (after its 1001 group); Nothing when it has none.</summary>
        Friend Function XDataOf(app As String) As List(Of DxfPair)
            Dim result As List(Of DxfPair) = Nothing
            For Each p In XD
                If p.Code = 1001 Then
                    If result IsNot Nothing Then Exit For
                    If String.Equals(p.Value, app, StringComparison.OrdinalIgnoreCase) Then result = New List(Of DxfPair)
                ElseIf result IsNot Nothing Then
                    result.Add(p)
                End If
            Next
            Return result
        End Function

        ''' <summary>AcadAnnotative xdata (1070 version, 1070 flag) gives the annotative state.</summary>
        Friend Function AnnoState() As AnnotativeStates
            Dim x = XDataOf("AcadAnnotative")
            If x Is Nothing Then Return AnnotativeStates.False
            Dim flags = x.Where(Function(p) p.Code = 1070).ToList
            Return If(flags.Count >= 2 AndAlso flags(1).Value.Trim = "1", AnnotativeStates.True, AnnotativeStates.False)
        End Function
    End Class

    ' ===================== symbol tables =====================

    ''' <summary>A symbol table: enumerates the ids of its records.</summary>
    Public Class SymbolTable
        Inherits DBObject
        Implements IEnumerable
        Friend ReadOnly Records As New List(Of SymbolTableRecord)

        Friend Sub New()
            Dxf = "TABLE"
        End Sub

        Public Function Has(key As String) As Boolean
            Return Find(key) IsNot Nothing
        End Function

        ''' <summary>
        ''' In this stub, no check is made that the table is open for write or that the name is new,
        ''' so two records can share a name. AutoCAD rejects a duplicate name with
        ''' eDuplicateRecordName and requires the table to be open for write.
        ''' </summary>
        Public Function Add(value As SymbolTableRecord) As ObjectId
            value.Owner = Me
            Db.Register(value)
            Records.Add(value)
            Db.Added.Add(value)
            Return value.ObjectId
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Records.Select(Function(r) r.ObjectId).ToList.GetEnumerator
        End Function

        ''' <summary>The id of the record of that name (any case); eKeyNotFound when there is none.</summary>
        Default Public ReadOnly Property Item(key As String) As ObjectId
            Get
                Dim r = Find(key)
                ' This throws ArgumentException with the status text in its message, where AutoCAD
                ' throws Autodesk.AutoCAD.Runtime.Exception with ErrorStatus.KeyNotFound.
                If r Is Nothing Then Throw New ArgumentException("eKeyNotFound: " & key)
                Return r.ObjectId
            End Get
        End Property

        Friend Function Find(name As String) As SymbolTableRecord
            Return Records.FirstOrDefault(Function(r) Not r.Erased AndAlso String.Equals(r.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>Adds a record made by the stand-in itself (defaults, reader).</summary>
        Friend Function AddNew(Of T As {SymbolTableRecord, New})(dxfName As String, name As String, ParamArray groups As DxfPair()) As T
            Dim r As New T
            r.Dxf = dxfName : r.Name = name : r.Owner = Me
            r.G.AddRange(groups)
            If Db IsNot Nothing Then Db.Register(r)
            Records.Add(r)
            Return r
        End Function
    End Class

    Public Class BlockTable
        Inherits SymbolTable
        Friend Sub New()
        End Sub
    End Class

    Public Class LayerTable
        Inherits SymbolTable
        Friend Sub New()
        End Sub
    End Class

    Public Class LinetypeTable
        Inherits SymbolTable
        Friend Sub New()
        End Sub
    End Class

    Public Class TextStyleTable
        Inherits SymbolTable
        Friend Sub New()
        End Sub
    End Class

    Public Class DimStyleTable
        Inherits SymbolTable
        Friend Sub New()
        End Sub
    End Class

    Public Class RegAppTable
        Inherits SymbolTable
        Friend Sub New()
        End Sub
    End Class

    Public Class UcsTable
        Inherits SymbolTable
        Friend Sub New()
        End Sub
    End Class

    Public Class ViewTable
        Inherits SymbolTable
        Friend Sub New()
        End Sub
    End Class

    Public Class SymbolTableRecord
        Inherits DBObject
        Public Property Name As String = ""

        Friend Sub New()
        End Sub
    End Class

    Public Class DimStyleTableRecord
        Inherits SymbolTableRecord
    End Class

    Public Class RegAppTableRecord
        Inherits SymbolTableRecord
    End Class

    Public Class UcsTableRecord
        Inherits SymbolTableRecord
    End Class

    Public Class ViewTableRecord
        Inherits SymbolTableRecord
        Public Property CenterPoint As Point2d
        Public Property Height As Double
        Public Property Width As Double
        Public Property IsPaperspaceView As Boolean

        Public Sub New()
            Dxf = "VIEW"
        End Sub
    End Class

    Public Class LayerTableRecord
        Inherits SymbolTableRecord

        ''' <summary>Off: the colour number is negative.</summary>
        Public ReadOnly Property IsOff As Boolean
            Get
                Return GI(62, 7) < 0
            End Get
        End Property
        Public ReadOnly Property IsFrozen As Boolean
            Get
                Return (GI(70) And 1) <> 0
            End Get
        End Property
        Public ReadOnly Property IsLocked As Boolean
            Get
                Return (GI(70) And 4) <> 0
            End Get
        End Property
        Public ReadOnly Property IsPlottable As Boolean
            Get
                Return GI(290, 1) <> 0
            End Get
        End Property
        Public ReadOnly Property Color As Color
            Get
                Return Color.FromDxf(GS(62, "7"), GS(420))
            End Get
        End Property
        Public ReadOnly Property LineWeight As LineWeight
            Get
                Return CType(GI(370, -3), LineWeight)
            End Get
        End Property
        Public ReadOnly Property Transparency As Transparency
            Get
                Dim x = XDataOf("AcCmTransparency")
                Dim v = If(x Is Nothing, Nothing, x.Where(Function(p) p.Code = 1071).Select(Function(p) p.Value).FirstOrDefault)
                Return If(v Is Nothing, New Transparency(2, 255), Transparency.FromDxf(v))
            End Get
        End Property
        Public ReadOnly Property LinetypeObjectId As ObjectId
            Get
                Dim lt = Db.Linetypes.Find(GS(6, "Continuous"))
                If lt Is Nothing Then lt = Db.Linetypes.Find("Continuous")
                Return If(lt Is Nothing, ObjectId.Null, lt.ObjectId)
            End Get
        End Property
    End Class

    Public Class LinetypeTableRecord
        Inherits SymbolTableRecord

        ''' <summary>The groups of each dash (each starts with group 49).</summary>
        Private Function Dashes() As List(Of List(Of DxfPair))
            Dim result As New List(Of List(Of DxfPair))
            For Each p In G
                If p.Code = 49 Then result.Add(New List(Of DxfPair))
                If result.Count > 0 Then result(result.Count - 1).Add(p)
            Next
            Return result
        End Function

        Private Function DashValue(index As Integer, code As Integer, def As String) As String
            For Each p In Dashes()(index)
                If p.Code = code Then Return p.Value
            Next
            Return def
        End Function

        Public ReadOnly Property NumDashes As Integer
            Get
                Return Dashes.Count
            End Get
        End Property
        Public Function DashLengthAt(index As Integer) As Double
            Return Num(DashValue(index, 49, "0"))
        End Function
        Public Function ShapeNumberAt(index As Integer) As Integer
            Return CInt(Num(DashValue(index, 75, "0")))
        End Function
        Public Function ShapeOffsetAt(index As Integer) As Vector2d
            Return New Vector2d(Num(DashValue(index, 44, "0")), Num(DashValue(index, 45, "0")))
        End Function
        ''' <summary>
        ''' The DXF group 50 value is stored in degrees and is converted here to radians, which is
        ''' the unit AutoCAD's ShapeRotationAt returns.
        ''' </summary>
        Public Function ShapeRotationAt(index As Integer) As Double
            Return Num(DashValue(index, 50, "0")) * Math.PI / 180
        End Function
        Public Function ShapeScaleAt(index As Integer) As Double
            Return Num(DashValue(index, 46, "0"))
        End Function
        Public Function TextAt(index As Integer) As String
            Return DashValue(index, 9, "")
        End Function
    End Class

    Public Class TextStyleTableRecord
        Inherits SymbolTableRecord

        Public ReadOnly Property FileName As String
            Get
                Return GS(3, "")
            End Get
        End Property
        Public ReadOnly Property BigFontFileName As String
            Get
                Return GS(4, "")
            End Get
        End Property
        Public ReadOnly Property TextSize As Double
            Get
                Return GD(40)
            End Get
        End Property
        Public ReadOnly Property ObliquingAngle As Double
            Get
                ' Group 50 is stored in degrees, and the conversion gives radians to match
                ' AutoCAD's ObliquingAngle.
                Return GD(50) * Math.PI / 180
            End Get
        End Property
        Public ReadOnly Property IsVertical As Boolean
            Get
                Return (GI(70) And 4) <> 0
            End Get
        End Property
        Public ReadOnly Property Annotative As AnnotativeStates
            Get
                Return AnnoState()
            End Get
        End Property
        Public ReadOnly Property PaperOrientation As PaperOrientationStates
            Get
                Dim x = XDataOf("AcadAnnoPO")
                Return If(x IsNot Nothing AndAlso x.Any(Function(p) p.Code = 1070 AndAlso p.Value.Trim = "1"), PaperOrientationStates.True, PaperOrientationStates.False)
            End Get
        End Property
        ''' <summary>The TrueType font from the style's ACAD xdata (1000 type face, 1071 flags); empty for SHX fonts.</summary>
        Public ReadOnly Property Font As GraphicsInterface.FontDescriptor
            Get
                Dim x = XDataOf("ACAD")
                If x Is Nothing Then Return New GraphicsInterface.FontDescriptor("", 0)
                Dim face = x.Where(Function(p) p.Code = 1000).Select(Function(p) p.Value).FirstOrDefault
                Dim flags = x.Where(Function(p) p.Code = 1071).Select(Function(p) CLng(Num(p.Value))).FirstOrDefault
                Return New GraphicsInterface.FontDescriptor(face, flags)
            End Get
        End Property
    End Class

    ''' <summary>A block definition, model space or a paper space; enumerates the ids of its entities.</summary>
    Public Class BlockTableRecord
        Inherits SymbolTableRecord
        Implements IEnumerable
        Friend ReadOnly Entities As New List(Of Entity)
        Friend Flags As Integer
        Friend Origin As Point3d
        Friend LayoutObj As Layout

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Entities.Select(Function(e) e.ObjectId).ToList.GetEnumerator
        End Function

        Public ReadOnly Property IsLayout As Boolean
            Get
                Return Name.Equals("*Model_Space", StringComparison.OrdinalIgnoreCase) OrElse Name.StartsWith("*Paper_Space", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property
        Public ReadOnly Property IsAnonymous As Boolean
            Get
                Return (Flags And 1) <> 0 OrElse (Name.StartsWith("*") AndAlso Not IsLayout)
            End Get
        End Property
        Public ReadOnly Property IsFromExternalReference As Boolean
            Get
                Return (Flags And 4) <> 0
            End Get
        End Property
        Public ReadOnly Property IsFromOverlayReference As Boolean
            Get
                Return (Flags And 8) <> 0
            End Get
        End Property

        ''' <summary>The dynamic block this anonymous record is a copy of (AcDbBlockRepBTag xdata, 1005 handle).</summary>
        Friend Function DynamicSource() As BlockTableRecord
            Dim x = XDataOf("AcDbBlockRepBTag")
            Dim h = If(x Is Nothing, Nothing, x.Where(Function(p) p.Code = 1005).Select(Function(p) p.Value).FirstOrDefault)
            If h Is Nothing Then Return Nothing
            Dim hv = DxfReader.ParseHandle(h)
            Return Db.Blocks.Records.OfType(Of BlockTableRecord).FirstOrDefault(Function(r) r.HandleValue = hv AndAlso r IsNot Me)
        End Function

        ''' <summary>A dynamic block has the ACAD_ENHANCEDBLOCK entry in its extension dictionary, or anonymous copies pointing back to it.</summary>
        Public ReadOnly Property IsDynamicBlock As Boolean
            Get
                If XDict IsNot Nothing AndAlso XDict.Find("ACAD_ENHANCEDBLOCK") IsNot Nothing Then Return True
                Return AnonymousCopies.Count > 0
            End Get
        End Property

        Private Function AnonymousCopies() As List(Of BlockTableRecord)
            Return Db.Blocks.Records.OfType(Of BlockTableRecord).Where(Function(r) Not r.Erased AndAlso r.DynamicSource Is Me).ToList
        End Function

        Public Function GetAnonymousBlockIds() As ObjectIdCollection
            Return New ObjectIdCollection(AnonymousCopies.Select(Function(r) r.ObjectId))
        End Function

        ''' <summary>References of this block wherever they stand; directOnly False adds, up the nesting,
        ''' the references of the block definitions that hold one.</summary>
        Public Function GetBlockReferenceIds(directOnly As Boolean, forceValidity As Boolean) As ObjectIdCollection
            Dim ids As New List(Of ObjectId), seen As New HashSet(Of BlockTableRecord) From {Me}, todo As New Queue(Of BlockTableRecord)(seen)
            While todo.Count > 0
                Dim target = todo.Dequeue
                For Each r As BlockTableRecord In Db.Blocks.Records
                    If r.Erased Then Continue For
                    For Each e In r.Entities
                        Dim br = TryCast(e, BlockReference)
                        If br Is Nothing OrElse br.Btr IsNot target Then Continue For
                        ids.Add(br.ObjectId)
                        If Not directOnly AndAlso Not r.IsLayout AndAlso seen.Add(r) Then todo.Enqueue(r)
                    Next
                Next
            End While
            Return New ObjectIdCollection(ids)
        End Function

        Public ReadOnly Property LayoutId As ObjectId
            Get
                Return If(LayoutObj Is Nothing, ObjectId.Null, LayoutObj.ObjectId)
            End Get
        End Property

        ''' <summary>Layout name for group 410: "Model", the paper layout's name, or "" inside a block definition.</summary>
        Friend ReadOnly Property LayoutName As String
            Get
                Return If(LayoutObj Is Nothing, "", LayoutObj.LayoutName)
            End Get
        End Property
    End Class

    ' ===================== dictionaries and layouts =====================

    Public Structure DBDictionaryEntry
        Public ReadOnly Property Key As String
        Public ReadOnly Property Value As ObjectId

        Friend Sub New(key As String, value As ObjectId)
            Me.Key = key : Me.Value = value
        End Sub
    End Structure

    Public Class DBDictionary
        Inherits DBObject
        Implements IEnumerable
        Friend ReadOnly Entries As New List(Of KeyValuePair(Of String, DBObject))

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Entries.Where(Function(e) Not e.Value.Erased).Select(Function(e) New DBDictionaryEntry(e.Key, e.Value.ObjectId)).ToList.GetEnumerator
        End Function

        Friend Function Find(key As String) As DBObject
            Return Entries.Where(Function(e) String.Equals(e.Key, key, StringComparison.OrdinalIgnoreCase)).Select(Function(e) e.Value).FirstOrDefault
        End Function
    End Class

    Public Class Layout
        Inherits DBObject
        Friend Btr As BlockTableRecord

        ''' <summary>Group 1 of the AcDbLayout part (the AcDbPlotSettings part has a group 1 too).</summary>
        Public ReadOnly Property LayoutName As String
            Get
                Dim k = G.FindIndex(Function(p) p.Code = 100 AndAlso p.Value.Trim = "AcDbLayout")
                Return If(G.Skip(Math.Max(0, k)).Where(Function(p) p.Code = 1).Select(Function(p) p.Value).FirstOrDefault, "")
            End Get
        End Property
    End Class

End Namespace
