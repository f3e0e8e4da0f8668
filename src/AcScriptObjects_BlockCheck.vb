' Counts block references on one layer of the active AutoCAD drawing against closed polylines
' and/or hatches on another layer, and writes the counts to a report table with a warning flag.
' The property-grid properties at the end fill the private fields. executeFunction reads those
' fields, validates the two layer filters, and builds selection sets under a document lock and a
' read transaction before tallying and comparing. The warning expects one block per closed area
' element, and any open polyline also raises it. Inherited filter and screenshot settings are
' hidden from the grid because the check uses only its own layer and name fields.
Imports Autodesk.AutoCAD.DatabaseServices
Imports System.ComponentModel
Imports System.ComponentModel.DesignerCategoryAttribute


Imports CBox_BASE.CBoxBase
Imports CBox_BASE.CBoxBaseTypes
Imports CBox_BASE.CBoxLicenceManagementv2_Extension


Imports CBox_BASE.CBoxBaseFunctions
Imports CBox_BASE.CBoxBaseObjects
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOStringLib.TORTERIOStringTools
Imports TORTERIO.TORTERIOTools.TORTERIOTypeConversion
Imports TORTERIO.TORTERIOAcadConn
Imports CBoxToolsCAD.CBoxConstants.Filter
Imports CBoxToolsCAD.CBoxConstants

Imports CBoxToolsCAD
Imports CBoxToolsCAD.CBoxTypeConverters
Imports Autodesk.AutoCAD.Internal


Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports System.IO
Imports Autodesk.AutoCAD.Runtime


'##########################################################################################
'Funktionsklasse	
<System.Serializable()> Public Class AcScriptObjects_BlockCheck
    Inherits CBoxBase_EntityList

    ' Einstellungen Funktion

    Private pBlockLayer As String = "ARRAEINF-B-------4--"
    ''' <summary>
    ''' "*" (or an empty string) means no block-name filter, so every block reference on the block
    ''' layer is counted.
    ''' </summary>
    Private pBlockName As String = "*"
    Private pPolyLayer As String = "ARRARAID-G------00--"
    Private pDisplayText As String = "Raumblock"
    ''' <summary>
    ''' Decides which area elements are selected and compared with the block count; see the Select
    ''' Case in executeFunction.
    ''' </summary>
    Private pElementTyp As AreaTypes = AreaTypes.Polyline '--> AreaTypes

    ''' <summary>
    ''' The enum is Integer-backed, so a stored value outside 0..2 can still arrive; executeFunction
    ''' handles that in its Case Else branch.
    ''' </summary>
    Public Enum AreaTypes As Integer
        Polyline = 0
        Hatch = 1
        Both = 2
    End Enum

    ''' <summary>
    ''' Like the other display texts, the German wording is chosen when the short language code
    ''' starts with "DE" (compared in upper case), otherwise English.
    ''' </summary>
    Overrides ReadOnly Property AcScriptItemName As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Polygon:Block check (vergleicht Blockzahl vs. Polylinienanzahl/Schraffuranzahl)"
            Else
                Return "Polygon:Check (compares counting of blockreferences vs. polyline-count/hatchcount)"
            End If
        End Get
    End Property

    Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                ' The description is the group name from AcScriptItemGroupName, a line break, and
                ' then the same text as the item name.
                Return AcScriptItemGroupName & ": " & vbCrLf & "Polygon:Block check (vergleicht Blockzahl vs. Polylinienanzahl/Schraffuranzahl)"
            Else
                Return AcScriptItemGroupName & ": " & vbCrLf & "Polygon:Check (compares counting of blockreferences vs. polyline-count/hatchcount)"
            End If
        End Get
    End Property

    Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            ' The group name comes from a constant table indexed by the numeric language code, so
            ' it follows the same language setting as the other texts.
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_DWGSTRUCTURE(CBoxBase.LanguageCodeAsInt)
        End Get
    End Property

    Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Polygon:Block check (vergleicht Blockzahl vs. Polylinienanzahl/Schraffuranzahl)"
            Else
                Return "Polygon:Check (compares counting of blockreferences vs. polyline-count/hatchcount)"
            End If
        End Get
    End Property

    Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True ' gibt an, ob diese Funktion außerhalb der Entwicklungsumgebung unterstützt wird
        End Get
    End Property

    Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            'Datum im Format "yyyy-MM-dd"
            Return "2022-08-30"
        End Get
    End Property

    ''' <summary>
    ''' Performs no setup and returns True; the single assignment inside Try cannot throw, so the
    ''' empty Catch is never reached.
    ''' </summary>
    Overrides Function initAssembly(Path As String) As Boolean
        Dim bRet As Boolean = False
        Try
            bRet = True
        Catch ex As Exception

        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Returns False when either layer filter is empty or when anything inside the locked section
    ''' throws, and adds a message in both cases. An element type outside the enum also sets the
    ''' result to False. On success the result table has already been handed to the report writer.
    ''' </summary>
    Overrides Function executeFunction(AcadDoc As Document) As Boolean

        Dim bRet As Boolean = True

        'PLausibilisieren inputs
        If bRet AndAlso String.IsNullOrEmpty(pBlockLayer) Then
            ' Validation stops at the first empty filter: once bRet is False, the later check and
            ' the whole execution block are skipped, so only one message is raised.
            bRet = False
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Kein (gültiger) 'Blockname-Filter' definiert", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.UNDEFINED, False, Nothing)
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("No (valid) filter for 'Blockname-Filter' defined", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.UNDEFINED, False, Nothing)
            End If
        End If

        If bRet AndAlso String.IsNullOrEmpty(pPolyLayer) Then
            bRet = False
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Kein (gültiger) 'Layername-Filter' definiert", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.UNDEFINED, False, Nothing)
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("No (valid) filter for 'Layername-Filter' defined", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.UNDEFINED, False, Nothing)
            End If
        End If

        'Ausführung
        If bRet Then

            Dim docLock As DocumentLock = Nothing
            Dim ACTransaction As Transaction = Nothing
            Try
                ' The lock is taken before the transaction starts and released after it in
                ' Finally, so all reads below run while the document is locked.
                docLock = AcadDoc.LockDocument
                ACTransaction = AcadDoc.Database.TransactionManager.StartTransaction()

                Dim ACSSet_Polyline As SelectionSet = Nothing
                Dim ACSSet_Hatch As SelectionSet = Nothing
                Dim ACSSet_Block As SelectionSet = Nothing

                ' With "*" or an empty name, selection is by object type INSERT alone; any other
                ' text goes to the block-name selection, which receives pBlockName as its name
                ' filter.
                If pBlockName = String.Empty OrElse pBlockName = "*" Then
                    ACSSet_Block = TORTERIOAcTools.getSelectionSet_ByObjectType(AcadDoc.Editor, "INSERT", pBlockLayer, True, False, "")
                Else
                    ACSSet_Block = TORTERIOAcTools.getSelectionSet_ByBlockNames(AcadDoc.Editor, pBlockName, pBlockLayer, True, False, "")
                End If


                Dim bHatch As Boolean = False
                Dim bPoly As Boolean = False

                ' Maps the element type to two flags that gate both the selections and the table
                ' rows; for example, Both sets both flags, so the block count must equal the
                ' closed-polyline count and the hatch count.
                Select Case pElementTyp
                    Case AreaTypes.Polyline
                        bPoly = True
                    Case AreaTypes.Hatch
                        bHatch = True
                    Case AreaTypes.Both
                        bHatch = True
                        bPoly = True
                    ' Reached only for an integer outside 0..2; bRet becomes False, but both flags
                    ' stay False, so no area selection is made and the table below holds just the
                    ' block row.
                    Case Else
                        bRet = False
                        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Kein (gültiger) 'ElementTyp' definiert", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.UNDEFINED, False, Nothing)
                        Else
                            TORTERIOTools.TORTERIOMessaging.MessageAdd2("No (valid) filter for 'ElementType' defined", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.UNDEFINED, False, Nothing)
                        End If

                End Select

                ' The wildcard type pattern selects every entity type whose name contains POLY, on
                ' the same element layer that the hatch selection uses.
                If bPoly Then ACSSet_Polyline = TORTERIOAcTools.getSelectionSet_ByObjectType(AcadDoc.Editor, "*POLY*", pPolyLayer, True, False, "")

                If bHatch Then ACSSet_Hatch = TORTERIOAcTools.getSelectionSet_ByObjectType(AcadDoc.Editor, "HATCH", pPolyLayer, True, False, "")


                Dim iCount_Block As Integer = 0
                Dim iCount_Polyline As Integer = 0
                Dim iCount_Hatch As Integer = 0
                Dim iCount_OpenPoly As Integer = 0

                'Nun alle Polylinien zeigen und später darauf reagieren, d.h: anzeigen welche offen und geschlossen sind und deren Anzahl vs. Blöcke vergleichen

                If Not ACSSet_Hatch Is Nothing Then
                    ' A set left as Nothing (type not requested, or nothing found) keeps its count
                    ' at zero.
                    If ACSSet_Hatch.Count > 0 Then
                        iCount_Hatch = ACSSet_Hatch.Count
                    End If
                End If

                If Not ACSSet_Block Is Nothing Then
                    If ACSSet_Block.Count > 0 Then
                        iCount_Block = ACSSet_Block.Count
                    End If
                End If

                If Not ACSSet_Polyline Is Nothing Then
                    If ACSSet_Polyline.Count > 0 Then
                        iCount_Polyline = ACSSet_Polyline.Count

                        'Minus Pl offene Polylinien -> später ausgeben
                        For Each objId As ObjectId In ACSSet_Polyline.GetObjectIds
                            ' Invalid and erased IDs are skipped; they stay in the total count but
                            ' are never counted as open.
                            If objId.IsValid Then
                                If Not objId.IsErased Then
                                    ' Entities that do not cast to Curve are likewise treated as
                                    ' closed, because only a Curve with Closed = False increments
                                    ' the open counter.
                                    Dim objCurve As Curve = TryCast(ACTransaction.GetObject(objId, OpenMode.ForRead), Curve)
                                    If Not objCurve Is Nothing Then
                                        If objCurve.Closed = False Then
                                            'geöffnete Polyline nach Vergleich entfernen
                                            iCount_OpenPoly += 1
                                        End If
                                    End If
                                End If
                            End If
                        Next
                        ' The polyline count becomes the closed count; for example, 6 selected
                        ' with 1 open gives 5 closed and 1 open.
                        iCount_Polyline -= iCount_OpenPoly
                    End If
                End If

                'Nun vergleichen: Block vs. Polylinie bzw. Schraffuren

                'Typ Layer   Count
                'Polylinie   xy  6
                'Schraffur   xy  3
                'Raumblock   xy  4

                'Datensatz mit Typen auf 3 Typen -> Hatch mit Layer , GeoPoly mit Layer, Block mit Layer
                Dim ds As New DataSet

                ' A one-table DataSet with the columns Type, Layer and Count is the format handed
                ' to the report writer; Count is typed String, so the integers are stored as text.
                Dim t1 As DataTable = New DataTable("")
                ds.Tables.Add(t1)
                Dim dcType As DataColumn = t1.Columns.Add("Type", GetType(String))
                Dim dcLayer As DataColumn = t1.Columns.Add("Layer", GetType(String))
                Dim dcCount As DataColumn = t1.Columns.Add("Count", GetType(String))

                ' Captions are the visible headers and are localized below, while the column names
                ' stay fixed because the rows are filled by name.
                dcType.Caption = "Type"
                dcLayer.Caption = "Layer"
                dcCount.Caption = "Count"

                Dim LBL_Poly As String = "Polyline"
                Dim LBL_PolyOpen As String = "Polyline not closed"
                Dim LBL_Hatch As String = "Hatch"
                Dim LBL_Block As String = "Block"

                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    dcType.Caption = "Typ"
                    dcLayer.Caption = "Layer"
                    dcCount.Caption = "Anzahl"
                    LBL_Poly = "Polylinie"
                    LBL_PolyOpen = "nicht geschl. Polylinie"
                    LBL_Hatch = "Schraffur"
                    LBL_Block = "Block"
                End If


                ' The block row is always written; the open-polyline row is added whenever
                ' polylines are checked, even when no polyline is open.
                Dim row As DataRow = t1.NewRow
                row.Item("Type") = LBL_Block
                row.Item("Layer") = pBlockLayer
                row.Item("Count") = iCount_Block
                t1.Rows.Add(row)

                If bPoly Then
                    row = t1.NewRow
                    row.Item("Type") = LBL_Poly
                    row.Item("Layer") = pPolyLayer
                    row.Item("Count") = iCount_Polyline
                    t1.Rows.Add(row)

                    row = t1.NewRow
                    row.Item("Type") = LBL_PolyOpen
                    row.Item("Layer") = pPolyLayer
                    row.Item("Count") = iCount_OpenPoly
                    t1.Rows.Add(row)
                End If

                If bHatch Then
                    row = t1.NewRow
                    row.Item("Type") = LBL_Hatch
                    row.Item("Layer") = pPolyLayer
                    row.Item("Count") = iCount_Hatch
                    t1.Rows.Add(row)
                End If


                'Ausgabe der Daten ab hier
                Dim bwarning As Boolean = False
                'Warning Status ->
                'z.B. wenn Anzahl Objekte nicht 0, Bsp:  <> blockanzahl (schraffur und/order polyline) oder offene/nicht geschlossene Polylinien vorhanden

                If iCount_OpenPoly > 0 Then
                    ' Any open polyline forces the warning on its own; the counts are compared
                    ' only when all selected polylines are closed.
                    bwarning = True
                Else

                    ' With 4 blocks, 4 closed polylines and 3 hatches under Both, the hatch line
                    ' sets the warning; under Polyline alone the same drawing gives none.
                    If bPoly AndAlso Not iCount_Block = iCount_Polyline Then bwarning = True
                    If bHatch AndAlso Not iCount_Block = iCount_Hatch Then bwarning = True
                End If

                'Tabelle Zufügen
                WriteDoc.AddElement(Me, bwarning, ReportResultType, ds, ReportHeader, ReportDesc, ReportMaxDetailLines, Nothing, Nothing, Nothing, 100)

                'Info Text mit ClrB durch dem Bericht, je nach Report Feld
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    ' This is only a command-line note: the table and warning flag were already
                    ' passed to WriteDoc.AddElement, and the message asks the user to run the
                    ' report step that exports to DOCX.
                    TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Bitte 'Bericht erstellen/ausgeben' starten, um die Ausgabe in DOCX zu starten.", True, False, True)
                Else
                    TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Please start 'Report build/save' to export the results into a DOCX-file.", True, False, True)
                End If

            Catch ex As Exception
                ' Any exception from selection, reading or table building is reported with the
                ' exception object and sets the result to False; if the throw came before
                ' WriteDoc.AddElement, no report element is added.
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.UNDEFINED, False, Nothing) : bRet = False
            Finally
                ' The transaction is only read from and is disposed without Commit; it is released
                ' before the lock, in reverse order of acquisition.
                If Not ACTransaction Is Nothing Then ACTransaction.Dispose() : ACTransaction = Nothing
                If Not docLock Is Nothing Then docLock.Dispose() : docLock = Nothing
            End Try

        End If

        Return bRet

    End Function

    ''' <summary>
    ''' Always returns False; this check gathers its elements itself in executeFunction rather than
    ''' through per-entity matching.
    ''' </summary>
    Overrides Function matchesToList(ByRef TrAct As Transaction, ByRef DBEnt As DBObject) As Boolean
        Return False
    End Function

    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Blocklayer")>
    <System.ComponentModel.Description("Layerfilter for block-insertions / Layer auf dem der Block liegt")>
    <System.ComponentModel.Category("Function-Details: Filter Selection")>
    Public Property BlockLayer As String
        Get
            ' Layer filter passed to both kinds of block selection; if it is empty,
            ' executeFunction stops with a message.
            Return pBlockLayer
        End Get
        Set(value As String)
            pBlockLayer = value
        End Set
    End Property

    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Blockname")>
    <System.ComponentModel.Description("Name of the block to compare" & vbCrLf & "Blockname des zu Vergleichenden Blocks")>
    <System.ComponentModel.Category("Function-Details: Filter Selection")>
    <System.ComponentModel.Editor(GetType(CBoxToolsCAD.CBoxTypeConverters.FTextEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property BlockName As String
        Get
            ' "*" or empty selects all block references on the block layer; any other text is
            ' handed to the block-name selection.
            Return pBlockName
        End Get
        Set(value As String)
            pBlockName = value
        End Set
    End Property

    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Elementlayer")>
    <System.ComponentModel.Description("Layerfilter for polylines/hatches / Layer auf dem die Polylinie/Schraffuren liegt")>
    <System.ComponentModel.Category("Function-Details: Filter Selection")>
    Public Property PolyLayer As String
        Get
            ' Used for both the polyline and the hatch selection, and written into the Layer
            ' column of their rows.
            Return pPolyLayer
        End Get
        Set(value As String)
            pPolyLayer = value
        End Set
    End Property

    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Object-type")>
    <System.ComponentModel.Description("Type of Object / Art von Element")>
    <System.ComponentModel.Category("Function-Details: Filter Selection")>
    Public Property ElementTyp As AreaTypes
        Get
            ' Stored as AreaTypes; see the Select Case in executeFunction for the effect of each
            ' value.
            Return pElementTyp
        End Get
        Set(value As AreaTypes)
            pElementTyp = value
        End Set
    End Property

    ''' <summary>
    ''' Browsable(False) hides these inherited settings from the property grid; executeFunction
    ''' reads none of them and uses its own layer and name fields instead.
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
