' Counts drawing entities for up to ten paired object-type and layer-name filters and passes the
' counts to the report buffer as a three-column table. executeFunction walks the two ten-slot
' arrays index by index and calls getSelectionSet_ByObjectType for each pair where both filters
' are set. Each selection becomes one or more rows, depending on the two detail flags. The
' property-grid settings read and write those same arrays and flags, so whatever is set there
' before executeFunction runs decides which rows appear. Name, description and column texts switch
' to German when the language code starts with DE.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Imports System.Collections.Generic

Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcQuaderHelper

Imports TORTERIO.TORTERIOTools.TORTERIOMessaging


''' <summary>
''' Marked Serializable so the settings state held in the fields below (filters, detail flags,
''' report options) can be serialized with the object.
''' </summary>
<Serializable()>
Public Class AcScriptObjects_DWGSTRUCTURE_ObjectList10
    Inherits CBoxBase

#Region "Settings/Properties"
    ''' <summary>
    ''' Passed straight to the selection helper as its model-space flag; True by default, which
    ''' matches the DefaultValue attribute on ModelspaceOnly.
    ''' </summary>
    Private pModelSpaceOnly As Boolean = True
    ''' <summary>
    ''' Together with pListLayernamesDetailed this picks one of four row layouts in executeFunction.
    ''' With both False, each filter pair yields a single row holding the filter text and the total
    ''' count.
    ''' </summary>
    Private pListObjectTypesDetailed As Boolean = False
    ''' <summary>
    ''' When True, rows are split by the layer name read from each entity instead of repeating the
    ''' layer filter text.
    ''' </summary>
    Private pListLayernamesDetailed As Boolean = False

    ''' <summary>
    ''' Ten object-type filter slots, paired by index with pLayerNameFilter; ObjectTypes01..10 map
    ''' to indexes 0..9. Both arrays must keep the same length, because executeFunction takes its
    ''' loop bounds from this array and indexes the other one with the same i.
    ''' </summary>
    Private pObjectTypes() As String = {"", "", "", "", "", "", "", "", "", ""}
    ''' <summary>
    ''' Layer filter for the same slot. An entry that is empty or holds only separators makes
    ''' executeFunction skip the slot, even if its object type is set.
    ''' </summary>
    Private pLayerNameFilter() As String = {"", "", "", "", "", "", "", "", "", ""}

    'für Ergegnisausgabe im "Prüfentry"
    Private pReportHeader As String = ""
    Private pReportDesc As String = ""
    ''' <summary>
    ''' Handed unchanged to WriteDoc.AddElement; 0 is the default here and in the property's
    ''' DefaultValue.
    ''' </summary>
    Private pReportMaxDetailLines As Integer = 0
    Private pReportScreenshot As Boolean = False
    ''' <summary>
    ''' Starts as Undefined and is handed to WriteDoc.AddElement as the result type of this check.
    ''' </summary>
    Private pReportResultType As CheckResult.ReportResultType = CheckResult.ReportResultType.Undefined
#End Region

#Region "Main interface functions like execute, init, etc...."

    'Beschreibung der einzelnen Scripte
    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            ' Language rule used throughout the class: any short code that starts with DE,
            ' compared in upper case, gets the German text; every other code falls back to
            ' English.
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Elementanzahl je Objekttyp und Layer (Liste) (outdated)"
            Else
                Return "Number of objects by type and layer (list) (outdated)"
            End If
        End Get
    End Property
    ''' <summary>
    ''' Builds the text by putting the group name from AcScriptItemGroupName and a line break in
    ''' front of a short language-specific sentence.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return AcScriptItemGroupName & ": " & vbNewLine & "Elementanzahl je Objekttyp (wahlweise nur Modellbereich als Liste bis 10 Zeilen)"
            Else
                Return AcScriptItemGroupName & ": " & vbNewLine & "Number of objettypes (optional model-space only, as list up to 10 rows)"
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            ' The group name comes from a per-language table indexed by LanguageCodeAsInt, so it
            ' follows the same language setting as the other texts.
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_DWGSTRUCTURE(CBoxBase.LanguageCodeAsInt)
        End Get
    End Property
    ''' <summary>
    ''' Returns True unconditionally, so the script stays enabled even though isOutdated marks it as
    ''' outdated.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Returns the same text as AcScriptItemName in both languages.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Elementanzahl je Objekttyp und Layer (Liste) (outdated)"
            Else
                Return "Number of objects by type and layer (list) (outdated)"
            End If
        End Get
    End Property
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        'https://msdn.microsoft.com/de-de/library/aa237184(v=vs.60).aspx
        'https://msdn.microsoft.com/de-de/library/efs298c1(v=vs.90).aspx

        Dim ResultText As String = ""

        ' The long text names the replacement function, states the ten-row scope, and tells the
        ' user the results stay in the memory buffer until the report function is run. That
        ' function is named through the same group-name table.
        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
            ResultText = "Ersetzt durch 'Elemente gruppiert nach Layer und/oder nach Objekttyp'."
            ResultText &= vbNewLine & "Diese Funktion ermittelt die Anzahl der vorkommenden Objekttypen (wahlweise gesamte DWG oder nur Modellbereich)."
            ResultText &= vbNewLine & "Es wird eine Liste bis zu 10 solcher Objekttyp/Element Kombinationen als eine Liste ausgegeben."
            ResultText &= vbNewLine & ""
            ResultText &= vbNewLine & "Diese Funktion sammelt die Prüfergebnisse in einem Protokollbuffer (im Memory), um diese auszugeben, muss die Funktion '" & CBoxToolsCAD.CBoxConstants.CBoxGroupName_DWGSTRUCTURE(CBoxBase.LanguageCodeAsInt) & " ==> Bericht erstellen/ausgeben (aus Protokollbuffer)' nachfolgend ausgeführt werden."
        Else
            ResultText = "Replaced by 'Entities grouped by layer and/or by object type'"
            ResultText &= vbNewLine & "This function counts the number of different types of objects (whole drawing or model-space only)."
            ResultText &= vbNewLine & "A list of up to 10 rows (10 different combinations of objecttype/layer) will be generated"
            ResultText &= vbNewLine & ""
            ResultText &= vbNewLine & "This function stores the analyzation results in a protocoll buffer (in memory), to export them into a word-file you have to run function '" & CBoxToolsCAD.CBoxConstants.CBoxGroupName_DWGSTRUCTURE(CBoxBase.LanguageCodeAsInt) & " ==> Report build/save (from protocoll buffer)' after this module here so you get the DOCX-file created."
        End If

        Return ResultText
    End Function
    ''' <summary>
    ''' Hidden from the property grid and always True, marking this script as superseded by the
    ''' function named in AcScriptItemDescriptionsLong.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Overrides ReadOnly Property isOutdated() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Initialisierung der Function (aktuell immer TRUE)
    ''' </summary>
    ''' <param name="Path"></param>
    ''' <returns></returns>
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        ' ErrOK can only become True, since the Try block holds nothing that can throw. Path is
        ' not read, so the method returns True for any input.
        Dim ErrOK As Boolean = False

        Try

            ErrOK = True
        Catch ex As Exception

        End Try

        Return ErrOK
    End Function

    ''' <summary>
    ''' Ausführen der AutoCAD-Funktion(alität)
    ''' </summary>
    ''' <param name="AcadDoc">aktuelles Zeichnungsobjekt</param>
    ''' <returns>status ob Ausführung erfolgreich war</returns>
    Public Overrides Function executeFunction(ByVal AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean
        ' Tells whether the run finished without an exception. Whether any rows were produced is
        ' reported separately, as nChkOK, to the report call.
        Dim nOpOK As Boolean = True
        ' Declared outside the Try so the Finally block can dispose a transaction that an
        ' exception left open inside one of the layer-reading loops.
        Dim Trans As Transaction = Nothing

        Try

            ''Ergebnis-Protokoll vorbereiten
            Dim rDS As New DataSet
            ' A single table inside a DataSet is what WriteDoc.AddElement receives; the table name
            ' is left empty.
            Dim rDT As New DataTable("")
            rDS.Tables.Add(rDT)
            ' Column headers follow the UI language. All three columns are String, so the integer
            ' counts assigned below are stored in their text form, e.g. 12 becomes "12".
            If (CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE")) Then
                rDT.Columns.Add("Typ", GetType(String))
                rDT.Columns.Add("Layer", GetType(String))
                rDT.Columns.Add("Anzahl", GetType(String))
            Else
                rDT.Columns.Add("Type", GetType(String))
                rDT.Columns.Add("Layer", GetType(String))
                rDT.Columns.Add("Count", GetType(String))
            End If

            '====================================
            '== Analyse ObjectTypes + Layername 
            Dim iLBound As Integer = LBound(pObjectTypes)
            ' Bounds come from pObjectTypes only. With both arrays at ten entries this visits
            ' slots 0 to 9 in order, which is also the order of the report rows.
            Dim iUBound As Integer = UBound(pObjectTypes)
            For i As Integer = iLBound To iUBound
                ' Semicolons, the separator the property descriptions ask for, are turned into
                ' commas. The helper then receives one comma-separated list whichever separator
                ' was typed, e.g. "*LINE*;INSERT" becomes "*LINE*,INSERT".
                Dim sObjectType As String = pObjectTypes(i).Replace(";", ",")
                Dim sLayerNm As String = pLayerNameFilter(i).Replace(";", ",")

                ' A slot is used only if both filters still contain something after commas are
                ' removed and the text is trimmed. Type "LINE" with layer "" or " ; " is skipped
                ' and produces no row at all, not even a zero row.
                If (String.IsNullOrEmpty(sObjectType.Replace(",", "").Trim) = False AndAlso String.IsNullOrEmpty(sLayerNm.Replace(",", "").Trim) = False) Then
                    ' The editor, both normalised filter lists and the model-space flag go to the
                    ' shared selection helper; the last two arguments are always False and an
                    ' empty string here.
                    Dim sSS As SelectionSet = getSelectionSet_ByObjectType(AcadDoc.Editor, sObjectType, sLayerNm, pModelSpaceOnly, False, "")
                    ' A missing or empty selection falls through to the Else branch, which writes
                    ' a zero-count row whatever the detail flags say.
                    If (sSS IsNot Nothing AndAlso sSS.GetObjectIds.Length > 0) Then
                        ' The two flags select one of four layouts; exactly one branch runs,
                        ' because the four conditions cover every True/False combination.
                        If (pListObjectTypesDetailed = False AndAlso pListLayernamesDetailed = False) Then
                            '=========================================
                            '== Zeile je Objekttype/Layer-Name anlegen
                            Dim lDataRow As DataRow = Nothing
                            ' Summary row: the normalised filter texts and the raw number of
                            ' selected ids, e.g. type "*LINE*,INSERT", layer "WALL*", count 12.
                            ' Unlike the detailed branches, this count includes every id returned,
                            ' without the validity and erased checks.
                            lDataRow = rDT.NewRow
                            lDataRow(0) = sObjectType
                            lDataRow(1) = sLayerNm
                            lDataRow(2) = sSS.GetObjectIds.Length
                            rDT.Rows.Add(lDataRow)
                        ElseIf (pListObjectTypesDetailed = True AndAlso pListLayernamesDetailed = False) Then
                            '====================================================================
                            '== Zeile je Objekttype anlegen (ggf. Anzahl muss gezält werden)
                            Dim rObjects As New SortedDictionary(Of String, Integer)
                            ' Per-type split: ids are counted by their DXF class name, which is
                            ' read from the ObjectId itself and so needs no transaction. Invalid
                            ' and erased ids are left out of the count.
                            For Each nObjId As ObjectId In sSS.GetObjectIds
                                If (nObjId.IsValid) Then
                                    If (nObjId.IsErased = False) Then
                                        If (rObjects.ContainsKey(nObjId.ObjectClass.DxfName)) Then
                                            rObjects(nObjId.ObjectClass.DxfName) = rObjects(nObjId.ObjectClass.DxfName) + 1
                                        Else
                                            rObjects.Add(nObjId.ObjectClass.DxfName, 1)
                                        End If
                                    End If
                                End If
                            Next

                            ' One row per DXF name, in sorted key order; the layer column keeps
                            ' the filter text. Example: "*POLY*" on layer "0" matching three
                            ' LWPOLYLINE and one POLYLINE gives LWPOLYLINE/0/3, then POLYLINE/0/1.
                            For Each rObj As KeyValuePair(Of String, Integer) In rObjects
                                '=========================================
                                '== Zeile je Objekttype/Layer-Name anlegen
                                Dim lDataRow As DataRow = Nothing
                                lDataRow = rDT.NewRow
                                lDataRow(0) = rObj.Key
                                lDataRow(1) = sLayerNm
                                lDataRow(2) = rObj.Value
                                rDT.Rows.Add(lDataRow)
                            Next

                        ElseIf (pListObjectTypesDetailed = False AndAlso pListLayernamesDetailed = True) Then
                            '===============================================================
                            '== Zeile je Objekttype/First-Layer-Name anlegen (Anzahl zählen)
                            Dim rObjects As New SortedDictionary(Of String, Integer)
                            ' The per-layer split needs each entity's Layer property, so every id
                            ' is opened for read inside a transaction. The transaction is disposed
                            ' without Commit, which aborts it; nothing is lost because nothing is
                            ' modified.
                            Trans = AcadDoc.Database.TransactionManager.StartTransaction

                            ' Same validity filter as the per-type branch, so invalid or erased
                            ' ids are neither opened nor counted.
                            For Each nObjId As ObjectId In sSS.GetObjectIds
                                If (nObjId.IsValid) Then
                                    If (nObjId.IsErased = False) Then
                                        ' The result of GetObject is assigned to an Entity
                                        ' variable, so each selected id has to refer to an entity
                                        ' for its Layer to be read.
                                        Dim tmpEnt As Entity = Trans.GetObject(nObjId, OpenMode.ForRead)

                                        If (rObjects.ContainsKey(tmpEnt.Layer)) Then
                                            rObjects(tmpEnt.Layer) = rObjects(tmpEnt.Layer) + 1
                                        Else
                                            rObjects.Add(tmpEnt.Layer, 1)
                                        End If
                                    End If
                                End If
                            Next
                            ' Disposed right after counting and before the rows are built, so at
                            ' most one transaction is open at a time. Setting Trans to Nothing
                            ' keeps the Finally block from disposing it a second time.
                            Trans.Dispose()
                            Trans = Nothing

                            ' One row per layer found, sorted by layer name, with the type column
                            ' keeping the filter text. Example: "*WALL*" matching 5 entities on
                            ' WALL_LINE and 2 on WALL_HATCH gives WALL_HATCH/2 first, then
                            ' WALL_LINE/5.
                            For Each rObj As KeyValuePair(Of String, Integer) In rObjects
                                '================================================
                                '== Zeile je Objekttype/First-Layer-Name anlegen
                                Dim lDataRow As DataRow = Nothing
                                lDataRow = rDT.NewRow
                                lDataRow(0) = sObjectType
                                lDataRow(1) = rObj.Key
                                lDataRow(2) = rObj.Value
                                rDT.Rows.Add(lDataRow)
                            Next

                        ElseIf (pListObjectTypesDetailed = True AndAlso pListLayernamesDetailed = True) Then
                            '=======================================================
                            '== Zeile je Objekttype/Layer-Name anlegen (Anzahl zählen)
                            Dim rObjects As New SortedDictionary(Of String, Integer)
                            ' Both splits at once: the key joins the layer name and the DXF name
                            ' with ";" so each layer/type combination gets its own counter.
                            Trans = AcadDoc.Database.TransactionManager.StartTransaction

                            For Each nObjId As ObjectId In sSS.GetObjectIds
                                If (nObjId.IsValid) Then
                                    If (nObjId.IsErased = False) Then
                                        Dim tmpEnt As Entity = Trans.GetObject(nObjId, OpenMode.ForRead)

                                        ' Example: a LINE entity on layer WALL gives the key
                                        ' "WALL;LINE". The key is rebuilt for the lookup, the read
                                        ' and the write, but always from the same two values.
                                        If (rObjects.ContainsKey(String.Concat(tmpEnt.Layer, ";", nObjId.ObjectClass.DxfName))) Then
                                            rObjects(String.Concat(tmpEnt.Layer, ";", nObjId.ObjectClass.DxfName)) = rObjects(String.Concat(tmpEnt.Layer, ";", nObjId.ObjectClass.DxfName)) + 1
                                        Else
                                            rObjects.Add(String.Concat(tmpEnt.Layer, ";", nObjId.ObjectClass.DxfName), 1)
                                        End If
                                    End If
                                End If
                            Next
                            Trans.Dispose()
                            Trans = Nothing

                            For Each rObj As KeyValuePair(Of String, Integer) In rObjects
                                '================================================
                                '== Zeile je Objekttype/Layer-Name anlegen
                                Dim lDataRow As DataRow = Nothing
                                lDataRow = rDT.NewRow
                                ' The key is split back at ";" to fill the columns, with the type
                                ' from the second part and the layer from the first, so
                                ' "WALL;LINE" with count 4 becomes LINE/WALL/4. Because the layer
                                ' leads the key, rows come out sorted by layer first, then by
                                ' type.
                                lDataRow(0) = rObj.Key.Split(";")(1)
                                lDataRow(1) = rObj.Key.Split(";")(0)
                                lDataRow(2) = rObj.Value
                                rDT.Rows.Add(lDataRow)
                            Next

                        End If
                    Else
                        '================================
                        '== Blank-Line mit ObjType=LNm=0
                        Dim lDataRow As DataRow = Nothing
                        ' The zero row keeps the slot visible in the report: both normalised
                        ' filter texts and a count of 0, in every detail mode.
                        lDataRow = rDT.NewRow
                        lDataRow(0) = sObjectType
                        lDataRow(1) = sLayerNm
                        lDataRow(2) = 0
                        rDT.Rows.Add(lDataRow)
                    End If
                End If
            Next
            ' True when at least one row exists. Zero-count rows count too, so any slot with both
            ' filters set makes this True even if nothing matched.
            Dim nChkOK As Boolean = (rDT.Rows.Count > 0)

            ' Hands the table and the report settings to the report buffer only after every slot
            ' has been processed. The header, description and line-limit properties are read at
            ' this point. No file is written here.
            Call WriteDoc.AddElement(Me, nChkOK, pReportResultType, rDS, Me.ReportHeader, Me.ReportDesc, Me.ReportMaxDetailLines, Nothing, Nothing, Nothing, 100)

            ' Reached only when no exception was thrown during counting or the report call.
            nOpOK = True
            If (CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE")) Then
                ' Tells the user to run the report function, since the results so far exist only
                ' in memory.
                Call TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Bitte 'Bericht erstellen/ausgeben' starten, um die Ausgabe in DOCX zu starten.", True, False, True)
            Else
                Call TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Please start 'Report build/save' to export the results into a DOCX-file.", True, False, True)
            End If
        Catch ex As Exception
            ' Any exception, e.g. from the selection helper or from opening an entity, is logged
            ' under the script's name and makes the method return False. Rows collected before the
            ' failure never reach the report, because AddElement is called only after the loop.
            Call TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error in " & Me.AcScriptItemName, ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Auto, False, Nothing)
            nOpOK = False
        Finally
            ' Covers the case where an exception left a layer-reading loop before its own Dispose;
            ' after a normal run Trans is already Nothing.
            If (Trans IsNot Nothing) Then
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        Return nOpOK
    End Function

#End Region

#Region "Properites für Settings-Properties/Windows"
    'Properites (Settings) "normal"
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DefaultValue(True)>
    <System.ComponentModel.DisplayName("Modelspace only")>
    <System.ComponentModel.Description("Only objects in model-space" & vbNewLine & "Nur Objekte im Modellbereich")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property ModelspaceOnly() As Boolean
        Get
            ' Shown in the grid with default True, the same value the backing field starts with.
            Return pModelSpaceOnly
        End Get
        Set(ByVal Value As Boolean)
            pModelSpaceOnly = Value
        End Set
    End Property

    'Properites (Settings) "normal"
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DefaultValue(False)>
    <System.ComponentModel.DisplayName("List object-types detailed")>
    <System.ComponentModel.Description("If wildchars were used to specify an object type like '*POLY*' all objects (like polyline, 3d-polyline, ...) are listed in one row, if this option is activated each of the objects types are listed in separated rows" & vbNewLine & _
                                       "Wenn Object_Types mit WildChar definiert wurde, z.B. '*POLY*', wird vorgabemäßig dies in einer Zeile mit '*POLY*' ausgegeben. Ist diese Option aktiviert und dazu mehrere Objekttypen (Polyline, 3D-Polyline, ... ) entsprechend des Filters gefunden wurden, dann wird jeder Objekttyp einzeln ausgegeben.")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property ListObjectTypesDetailed() As Boolean
        Get
            Return pListObjectTypesDetailed
        End Get
        Set(ByVal Value As Boolean)
            pListObjectTypesDetailed = Value
        End Set
    End Property
    ''' <summary>
    ''' On its own this flag splits rows by layer only. With ListObjectTypesDetailed also True, rows
    ''' are split by every layer/type combination.
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DefaultValue(False)>
    <System.ComponentModel.DisplayName("List layer-names detailed")>
    <System.ComponentModel.Description("If wildchars were used to specify a layername like '*WALL*' all layers (like WALL_LINE, WALL_HATCH, ...) are listed in one row, if this option is activated each of the objects types are listed in separated rows" & vbNewLine & _
                                       "Wenn Layernamenfilter mit WildChar definiert wurde, z.B. '*WAND*', wird vorgabemäßig dies in einer Zeile mit '*WAND*' ausgegeben. Ist diese Option aktiviert und dazu mehrere Layer (WAND_LINIE, WAND_SCHRAFFUR, ... ) entsprechend des Filters gefunden wurden, dann wird jeder Layername einzeln ausgegeben.")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property ListLayernamesDetailed() As Boolean
        Get
            Return pListLayernamesDetailed
        End Get
        Set(ByVal Value As Boolean)
            pListLayernamesDetailed = Value
        End Set
    End Property

    ''' <summary>
    ''' Each ObjectTypesNN/LayerNameFilterNN pair reads and writes the same array index, NN minus
    ''' one, which is how executeFunction pairs them; slot 01 is index 0.
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Object-Type 01")>
    <System.ComponentModel.Description("Name of Objecttype, multiple object-types have to be separated by ';', wildchar allowed (e.g. *LINE*,*POLYL*;INSERT)." & vbNewLine & _
                                       "Name des Objekttyps, Mehrfachangaben mit ';' trennen, Wildchar zulässig (z.B.. *LINE*,*POLYL*;INSERT).")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property ObjectTypes01() As String
        Get
            Return pObjectTypes(0)
        End Get
        Set(ByVal Value As String)
            pObjectTypes(0) = Value
        End Set
    End Property
    ''' <summary>
    ''' Layer filter for slot 01, index 0 of pLayerNameFilter. It must be non-empty for
    ''' ObjectTypes01 to be evaluated at all.
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Layername-Filter 01")>
    <System.ComponentModel.Description("Name of Layer, multiple layer names have to be separated by ';', wildchar allowed." & vbNewLine & _
                                       "Name des Layers, Mehrfachangaben mit ';' trennen, Wildchar zulässig.")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property LayerNameFilter01() As String
        Get
            Return pLayerNameFilter(0)
        End Get
        Set(ByVal Value As String)
            pLayerNameFilter(0) = Value
        End Set
    End Property
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Object-Type 02")>
    <System.ComponentModel.Description("Name of Objecttype, multiple object-types have to be separated by ';', wildchar allowed (e.g. *LINE*,*POLYL*;INSERT)." & vbNewLine & _
                                       "Name des Objekttyps, Mehrfachangaben mit ';' trennen, Wildchar zulässig (z.B.. *LINE*,*POLYL*;INSERT).")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property ObjectTypes02() As String
        Get
            Return pObjectTypes(1)
        End Get
        Set(ByVal Value As String)
            pObjectTypes(1) = Value
        End Set
    End Property
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Layername-Filter 02")>
    <System.ComponentModel.Description("Name of Layer, multiple layer names have to be separated by ';', wildchar allowed." & vbNewLine & _
                                       "Name des Layers, Mehrfachangaben mit ';' trennen, Wildchar zulässig.")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property LayerNameFilter02() As String
        Get
            Return pLayerNameFilter(1)
        End Get
        Set(ByVal Value As String)
            pLayerNameFilter(1) = Value
        End Set
    End Property

    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Object-Type 03")>
    <System.ComponentModel.Description("Name of Objecttype, multiple object-types have to be separated by ';', wildchar allowed (e.g. *LINE*,*POLYL*;INSERT)." & vbNewLine & _
                                       "Name des Objekttyps, Mehrfachangaben mit ';' trennen, Wildchar zulässig (z.B.. *LINE*,*POLYL*;INSERT).")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property ObjectTypes03() As String
        Get
            Return pObjectTypes(2)
        End Get
        Set(ByVal Value As String)
            pObjectTypes(2) = Value
        End Set
    End Property
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Layername-Filter 03")>
    <System.ComponentModel.Description("Name of Layer, multiple layer names have to be separated by ';', wildchar allowed." & vbNewLine & _
                                       "Name des Layers, Mehrfachangaben mit ';' trennen, Wildchar zulässig.")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property LayerNameFilter03() As String
        Get
            Return pLayerNameFilter(2)
        End Get
        Set(ByVal Value As String)
            pLayerNameFilter(2) = Value
        End Set
    End Property

    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Object-Type 04")>
    <System.ComponentModel.Description("Name of Objecttype, multiple object-types have to be separated by ';', wildchar allowed (e.g. *LINE*,*POLYL*;INSERT)." & vbNewLine & _
                                       "Name des Objekttyps, Mehrfachangaben mit ';' trennen, Wildchar zulässig (z.B.. *LINE*,*POLYL*;INSERT).")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property ObjectTypes04() As String
        Get
            Return pObjectTypes(3)
        End Get
        Set(ByVal Value As String)
            pObjectTypes(3) = Value
        End Set
    End Property
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Layername-Filter 04")>
    <System.ComponentModel.Description("Name of Layer, multiple layer names have to be separated by ';', wildchar allowed." & vbNewLine & _
                                       "Name des Layers, Mehrfachangaben mit ';' trennen, Wildchar zulässig.")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property LayerNameFilter04() As String
        Get
            Return pLayerNameFilter(3)
        End Get
        Set(ByVal Value As String)
            pLayerNameFilter(3) = Value
        End Set
    End Property

    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Object-Type 05")>
    <System.ComponentModel.Description("Name of Objecttype, multiple object-types have to be separated by ';', wildchar allowed (e.g. *LINE*,*POLYL*;INSERT)." & vbNewLine & _
                                       "Name des Objekttyps, Mehrfachangaben mit ';' trennen, Wildchar zulässig (z.B.. *LINE*,*POLYL*;INSERT).")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property ObjectTypes05() As String
        Get
            Return pObjectTypes(4)
        End Get
        Set(ByVal Value As String)
            pObjectTypes(4) = Value
        End Set
    End Property
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Layername-Filter 05")>
    <System.ComponentModel.Description("Name of Layer, multiple layer names have to be separated by ';', wildchar allowed." & vbNewLine & _
                                       "Name des Layers, Mehrfachangaben mit ';' trennen, Wildchar zulässig.")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property LayerNameFilter05() As String
        Get
            Return pLayerNameFilter(4)
        End Get
        Set(ByVal Value As String)
            pLayerNameFilter(4) = Value
        End Set
    End Property

    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Object-Type 06")>
    <System.ComponentModel.Description("Name of Objecttype, multiple object-types have to be separated by ';', wildchar allowed (e.g. *LINE*,*POLYL*;INSERT)." & vbNewLine & _
                                       "Name des Objekttyps, Mehrfachangaben mit ';' trennen, Wildchar zulässig (z.B.. *LINE*,*POLYL*;INSERT).")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property ObjectTypes06() As String
        Get
            Return pObjectTypes(5)
        End Get
        Set(ByVal Value As String)
            pObjectTypes(5) = Value
        End Set
    End Property
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Layername-Filter 06")>
    <System.ComponentModel.Description("Name of Layer, multiple layer names have to be separated by ';', wildchar allowed." & vbNewLine & _
                                       "Name des Layers, Mehrfachangaben mit ';' trennen, Wildchar zulässig.")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property LayerNameFilter06() As String
        Get
            Return pLayerNameFilter(5)
        End Get
        Set(ByVal Value As String)
            pLayerNameFilter(5) = Value
        End Set
    End Property

    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Object-Type 07")>
    <System.ComponentModel.Description("Name of Objecttype, multiple object-types have to be separated by ';', wildchar allowed (e.g. *LINE*,*POLYL*;INSERT)." & vbNewLine & _
                                       "Name des Objekttyps, Mehrfachangaben mit ';' trennen, Wildchar zulässig (z.B.. *LINE*,*POLYL*;INSERT).")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property ObjectTypes07() As String
        Get
            Return pObjectTypes(6)
        End Get
        Set(ByVal Value As String)
            pObjectTypes(6) = Value
        End Set
    End Property
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Layername-Filter 07")>
    <System.ComponentModel.Description("Name of Layer, multiple layer names have to be separated by ';', wildchar allowed." & vbNewLine & _
                                       "Name des Layers, Mehrfachangaben mit ';' trennen, Wildchar zulässig.")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property LayerNameFilter07() As String
        Get
            Return pLayerNameFilter(6)
        End Get
        Set(ByVal Value As String)
            pLayerNameFilter(6) = Value
        End Set
    End Property

    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Object-Type 08")>
    <System.ComponentModel.Description("Name of Objecttype, multiple object-types have to be separated by ';', wildchar allowed (e.g. *LINE*,*POLYL*;INSERT)." & vbNewLine & _
                                       "Name des Objekttyps, Mehrfachangaben mit ';' trennen, Wildchar zulässig (z.B.. *LINE*,*POLYL*;INSERT).")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property ObjectTypes08() As String
        Get
            Return pObjectTypes(7)
        End Get
        Set(ByVal Value As String)
            pObjectTypes(7) = Value
        End Set
    End Property
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Layername-Filter 08")>
    <System.ComponentModel.Description("Name of Layer, multiple layer names have to be separated by ';', wildchar allowed." & vbNewLine & _
                                       "Name des Layers, Mehrfachangaben mit ';' trennen, Wildchar zulässig.")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property LayerNameFilter08() As String
        Get
            Return pLayerNameFilter(7)
        End Get
        Set(ByVal Value As String)
            pLayerNameFilter(7) = Value
        End Set
    End Property

    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Object-Type 09")>
    <System.ComponentModel.Description("Name of Objecttype, multiple object-types have to be separated by ';', wildchar allowed (e.g. *LINE*,*POLYL*;INSERT)." & vbNewLine & _
                                       "Name des Objekttyps, Mehrfachangaben mit ';' trennen, Wildchar zulässig (z.B.. *LINE*,*POLYL*;INSERT).")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property ObjectTypes09() As String
        Get
            Return pObjectTypes(8)
        End Get
        Set(ByVal Value As String)
            pObjectTypes(8) = Value
        End Set
    End Property
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Layername-Filter 09")>
    <System.ComponentModel.Description("Name of Layer, multiple layer names have to be separated by ';', wildchar allowed." & vbNewLine & _
                                       "Name des Layers, Mehrfachangaben mit ';' trennen, Wildchar zulässig.")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property LayerNameFilter09() As String
        Get
            Return pLayerNameFilter(8)
        End Get
        Set(ByVal Value As String)
            pLayerNameFilter(8) = Value
        End Set
    End Property

    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Object-Type 10")>
    <System.ComponentModel.Description("Name of Objecttype, multiple object-types have to be separated by ';', wildchar allowed (e.g. *LINE*,*POLYL*;INSERT)." & vbNewLine & _
                                       "Name des Objekttyps, Mehrfachangaben mit ';' trennen, Wildchar zulässig (z.B.. *LINE*,*POLYL*;INSERT).")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property ObjectTypes10() As String
        Get
            Return pObjectTypes(9)
        End Get
        Set(ByVal Value As String)
            pObjectTypes(9) = Value
        End Set
    End Property
    ''' <summary>
    ''' Last pair, index 9. An eleventh pair would need both arrays enlarged together, since the
    ''' loop takes its bounds from pObjectTypes and indexes pLayerNameFilter with them.
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Layername-Filter 10")>
    <System.ComponentModel.Description("Name of Layer, multiple layer names have to be separated by ';', wildchar allowed." & vbNewLine & _
                                       "Name des Layers, Mehrfachangaben mit ';' trennen, Wildchar zulässig.")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property LayerNameFilter10() As String
        Get
            Return pLayerNameFilter(9)
        End Get
        Set(ByVal Value As String)
            pLayerNameFilter(9) = Value
        End Set
    End Property

    'Properites (Settings) "normal"
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Report-Header")>
    <System.ComponentModel.Description("Report Header for this type of check (if empty then function-name will be used)." & vbNewLine & _
                                       "Bericht-Überschrift (wenn leer wird Funktions-Name verwendet).")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property ReportHeader() As String
        Get
            ' Read by executeFunction through Me.ReportHeader and passed on as it is, including
            ' when empty.
            Return pReportHeader
        End Get
        Set(ByVal Value As String)
            pReportHeader = Value
        End Set
    End Property

    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Report-Description")>
    <System.ComponentModel.Description("Report decsription for this type of check (if empty then function-description will be used)." & vbNewLine & _
                                       "Bericht-Überschrift (wenn leer wird Funktions-Beschreibung verwendet).")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property ReportDesc() As String
        Get
            ' Passed as it is to WriteDoc.AddElement as the description argument, empty or not.
            Return pReportDesc
        End Get
        Set(ByVal Value As String)
            pReportDesc = Value
        End Set
    End Property

    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Max Number of Lines")>
    <System.ComponentModel.DefaultValue(0)>
    <System.ComponentModel.Description("Maximum number of detail-lines in report, value <= 0 means 'report all lines'." & vbNewLine & _
                                       "Maximale Anzahl der auszugebenden Zeilen, Werte <= 0 steht für 'alle Zeilen ausgeben'.")>
    <System.ComponentModel.Category("Function-Details: Report")>
    Public Overridable Property ReportMaxDetailLines() As Integer
        Get
            ' Overridable and passed unchanged to the report call. executeFunction itself always
            ' builds every row, so any limiting of rows is left to the report side.
            Return pReportMaxDetailLines
        End Get
        Set(ByVal Value As Integer)
            pReportMaxDetailLines = Value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DisplayName("Screenshot create")>
    <System.ComponentModel.Description("If a screenshot should be created from the first object (if available)." & vbNewLine & _
                                       "Bestimmt, ob ein Screenshot vom ersten Element generiert und ausgegeben werden soll.")>
    <System.ComponentModel.Category("Function-Details")>
    Public Overridable Property ReportScreenshot() As Boolean
        Get
            Return pReportScreenshot
        End Get
        Set(ByVal Value As Boolean)
            pReportScreenshot = Value
        End Set
    End Property

    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Report-result-type")>
    <System.ComponentModel.Description("Type of result in Report / Art des Ergebnisses im Bericht")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property ReportResultType() As CheckResult.ReportResultType
        Get
            ' Value given to WriteDoc.AddElement as the result type; it starts as Undefined from
            ' the field initialiser.
            Return pReportResultType
        End Get
        Set(ByVal Value As CheckResult.ReportResultType)
            pReportResultType = Value
        End Set
    End Property
#End Region

End Class
