' Checks a drawing for title-block insertions and lists each one found together with the name of
' the layout it sits on. executeFunction first checks that the block-layer and element-layer
' filters are not empty. It then locks the document, opens a transaction and collects block
' references through a selection helper filtered by block name and layer. Each reference becomes a
' row in a one-table DataSet that is passed to WriteDoc.AddElement for the later DOCX report. The
' lock and transaction are released in a Finally block. The filter properties are edited in a
' property grid, which hides the inherited settings that do not apply here.
Imports CBox_BASE
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput

''' <summary>
''' Serializable lets an instance be serialized together with its private filter fields, so the
''' configured filters travel with it.
''' </summary>
<Serializable>
Public Class AcScriptObjects_DWGSTRUCTURE_PlankopfCheck
    Inherits CBoxBase_EntityList

    ''' <summary>
    ''' Area element kinds offered through the ElementTyp property; Both stands for polylines and
    ''' hatches together.
    ''' </summary>
    Public Enum AreaTypes
        Polyline = 0
        Hatch = 1
        Both = 2
    End Enum

    ''' <summary>
    ''' Default filter values. The block name "*" is handed unchanged to the selection helper as the
    ''' block-name filter, together with this layer.
    ''' </summary>
    Private pBlockLayer As String = "ARRAEINF-B-------4--"
    Private pBlockName As String = "*"
    Private pPolyLayer As String = "ARRARAID-G------00--"
    Private pDisplayText As String = "Raumblock"
    Private pElementTyp As AreaTypes = AreaTypes.Polyline

    ''' <summary>
    ''' German text is returned when the short language code starts with DE in any letter case;
    ''' every other language gets English.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Plankopf:Prüft ob ein Plankopf in einem Layout vorhanden ist"
            Else
                Return "Title block:Checks if a title block is in a layout"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Prefixes the group name and a line break to the same text that AcScriptItemName returns.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return Me.AcScriptItemGroupName & ": " & vbCrLf & "Plankopf:Prüft ob ein Plankopf in einem Layout vorhanden ist"
            Else
                Return Me.AcScriptItemGroupName & ": " & vbCrLf & "Title block:Checks if a title block is in a layout"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            ' The group name is looked up by the integer language code, so it follows the same
            ' language setting as the texts above.
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_DWGSTRUCTURE(CBoxBase.LanguageCodeAsInt)
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Plankopf:Prüft ob ein Plankopf in einem Layout vorhanden ist"
            Else
                Return "Title block:Checks if a title block is in a layout"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2024-08-29"
        End Get
    End Property

    Public Overrides Function initAssembly(Path As String) As Boolean
        ' The result starts as False, so an exception inside the Try leaves the initialisation
        ' reported as failed.
        initAssembly = False
        Try
            '--- INIT-Funktion ---

            initAssembly = True
        Catch ex As Exception

        End Try
    End Function

    Public Overrides Function executeFunction(AcadDoc As Document) As Boolean
        ' The result starts True, and each check runs only while it is still True. Only the first
        ' failing check queues a message: with both layers empty, only the block-layer message
        ' appears.
        executeFunction = True

        If executeFunction AndAlso String.IsNullOrEmpty(pBlockLayer) Then
            executeFunction = False
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Kein (gültiger) 'Blockname-Filter' definiert", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("No (valid) filter for 'Blockname-Filter' defined", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
            End If
        End If
        If executeFunction AndAlso String.IsNullOrEmpty(pPolyLayer) Then
            executeFunction = False
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Kein (gültiger) 'Layername-Filter' definiert", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("No (valid) filter for 'Layername-Filter' defined", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
            End If
        End If

        ' The document is locked before the transaction is started, and the Finally block disposes
        ' them in reverse order.
        If executeFunction Then
            Dim AcadLock As DocumentLock = Nothing
            Dim TrAct As Transaction = Nothing

            Try
                '--- AUSFÜHRUNGSCODE ---

                AcadLock = AcadDoc.LockDocument()
                TrAct = AcadDoc.Database.TransactionManager.StartTransaction

                'Create DataSet
                Dim DSReportData As New DataSet
                ' One unnamed table carries the report rows; the report writer receives the whole
                ' DataSet.
                Dim DTReportMain As New DataTable("")
                DSReportData.Tables.Add(DTReportMain)
                Dim IsNoResult As Boolean = False

                ' These column names are used as row indexers below, so renaming one here means
                ' renaming it in every row assignment.
                Dim DCBlockname As DataColumn = DTReportMain.Columns.Add("Blockname", GetType(String))
                Dim DCLayout As DataColumn = DTReportMain.Columns.Add("Layout", GetType(String))

                DCBlockname.Caption = "Blockname"
                DCLayout.Caption = "Layout"

                'START --- Build Report-Data

                'Selectionset für Blockreferenzen erstellen
                Dim SelSet As SelectionSet = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByBlockNames(AcadDoc.Editor,
                                                                                                 pBlockName,
                                                                                                 pBlockLayer,
                                                                                                 False,
                                                                                                 False,
                                                                                                 "")

                ' A Nothing or empty selection goes to the placeholder branch instead of producing
                ' an empty table.
                If Not SelSet Is Nothing AndAlso SelSet.Count > 0 Then
                    ' Objects are opened read-only in the current transaction. The For Each casts
                    ' every object to BlockReference, so any other object type raises an exception
                    ' that ends up in the Catch.
                    Dim colBREnt As DBObjectCollection = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.SelectionSet_to_DBObjectCollection(SelSet, TrAct, OpenMode.ForRead)

                    For Each BRent As BlockReference In colBREnt
                        ' The owner of a block reference is the block table record of the space
                        ' that holds it, and that record's LayoutId leads to the Layout whose name
                        ' is reported.
                        Dim BTr As BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, BRent.OwnerId, OpenMode.ForRead)
                        Dim LayoutName As String = CType(TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, BTr.LayoutId, OpenMode.ForRead), Layout).LayoutName
                        Dim Row4DS As DataRow = DTReportMain.NewRow

                        Row4DS("Blockname") = BRent.Name
                        Row4DS("Layout") = LayoutName

                        DTReportMain.Rows.Add(Row4DS)
                    Next
                Else
                    ' When nothing is found, a single row with fixed German text stands in for the
                    ' results, and IsNoResult tells the report writer that no match exists.
                    Dim Row4DS As DataRow = DTReportMain.NewRow

                    Row4DS("Blockname") = "Kein Plankopf gefunden"
                    Row4DS("Layout") = ""

                    DTReportMain.Rows.Add(Row4DS)

                    IsNoResult = True
                End If
                ' Results are only queued here; the report base settings (header, description,
                ' maximum detail lines) go along with the data.
                WriteDoc.AddElement(Me, IsNoResult, Me.ReportResultType, DSReportData, ReportHeader, ReportDesc, ReportMaxDetailLines, Nothing, Nothing, Nothing, 100)

                ' The DOCX export is a separate step, so the user is reminded to start it.
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Bitte 'Bericht erstellen/ausgeben' starten, um die Ausgabe in DOCX zu starten.", True, False, True)
                Else
                    TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Please start 'Report build/save' to export the results into a DOCX-file.", True, False, True)
                End If
            Catch ex As Exception
                ' Any failure is logged with its exception and makes the function return False.
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
                executeFunction = False
            Finally
                ' The transaction is disposed without a Commit. Because this method only reads
                ' objects, no drawing change is lost.
                If Not TrAct Is Nothing Then
                    TrAct.Dispose()
                    TrAct = Nothing
                End If

                If Not AcadLock Is Nothing Then
                    AcadLock.Dispose()
                    AcadLock = Nothing
                End If
            End Try
        End If
    End Function

    ''' <summary>
    ''' No single entity is ever reported as a match; all matching happens in executeFunction
    ''' through the selection set.
    ''' </summary>
    Overrides Function matchesToList(ByRef TrAct As Transaction, ByRef DBEnt As DBObject) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' This is the layer filter for the selection. An empty value stops executeFunction before the
    ''' drawing is touched.
    ''' </summary>
    <System.ComponentModel.Browsable(True),
    System.ComponentModel.DisplayName("Blocklayer"),
    System.ComponentModel.Description("Layerfilter for block-insertions / Layer auf dem der Block liegt"),
    System.ComponentModel.Category("Function-Details: Filter Selection")>
    Public Property BlockLayer As String
        Get
            Return pBlockLayer
        End Get
        Set(value As String)
            pBlockLayer = value
        End Set
    End Property

    ''' <summary>
    ''' The name filter is passed unchanged to the selection helper and is edited in the grid with a
    ''' text editor.
    ''' </summary>
    <System.ComponentModel.Browsable(True),
    System.ComponentModel.DisplayName("Blockname"),
    System.ComponentModel.Description("Name of the block to compare" & vbCrLf & "Blockname des zu Vergleichenden Blocks"),
    System.ComponentModel.Category("Function-Details: Filter Selection"),
    System.ComponentModel.Editor(GetType(CBoxToolsCAD.CBoxTypeConverters.FTextEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property BlockName As String
        Get
            Return pBlockName
        End Get
        Set(value As String)
            pBlockName = value
        End Set
    End Property

    ''' <summary>
    ''' An empty value stops executeFunction with a message, even though the selection itself uses
    ''' only the block layer and block name.
    ''' </summary>
    <System.ComponentModel.Browsable(True),
    System.ComponentModel.DisplayName("Elementlayer"),
    System.ComponentModel.Description("Layerfilter for polylines/hatches / Layer auf dem die Polylinie/Schraffuren liegt"),
    System.ComponentModel.Category("Function-Details: Filter Selection")>
    Public Property PolyLayer As String
        Get
            Return pPolyLayer
        End Get
        Set(value As String)
            pPolyLayer = value
        End Set
    End Property

    ''' <summary>
    ''' Lets the user choose which of the AreaTypes values applies.
    ''' </summary>
    <System.ComponentModel.Browsable(True),
    System.ComponentModel.DisplayName("Object-type"),
    System.ComponentModel.Description("Type of Object / Art von Element"),
    System.ComponentModel.Category("Function-Details: Filter Selection")>
    Public Property ElementTyp As AreaTypes
        Get
            Return pElementTyp
        End Get
        Set(value As AreaTypes)
            pElementTyp = value
        End Set
    End Property

    ''' <summary>
    ''' These inherited settings are hidden from the property grid, and their auto-implemented
    ''' overrides keep whatever value is assigned in code.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Overrides Property LayerFilter As String
    <System.ComponentModel.Browsable(False)>
    Public Overrides Property ObjectTypeFilter As String
    <System.ComponentModel.Browsable(False)>
    Public Overrides Property ModelspaceOnly As Boolean
    <System.ComponentModel.Browsable(False)>
    Public Overrides Property ReportGroupBy As String
    <System.ComponentModel.Browsable(False)>
    Public Overrides Property ReportHandleWithLink As Boolean
    <System.ComponentModel.Browsable(False)>
    Public Overrides Property ReportScreenshot As Boolean
    <System.ComponentModel.Browsable(False)>
    Public Overrides Property ReportScreenshotSizePercent As Integer
    <System.ComponentModel.Browsable(False)>
    Public Overrides Property ReportScreenshotContrastPercent As Integer
    <System.ComponentModel.Browsable(False)>
    Public Overrides Property ReportScreenshotBrightnessPercent As Integer

End Class
