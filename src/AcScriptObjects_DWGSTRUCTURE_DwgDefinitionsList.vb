' Lists the names of the records in one chosen AutoCAD symbol table or named dictionary of a
' drawing, filtered by include and exclude name lists, and queues them as a one-column report. The
' property-grid properties hold the table kind and the two filter strings. executeFunction reads
' them, checks activation, locks the document and opens the table in a read-only transaction. It
' then filters and sorts the names and passes a DataSet to WriteDoc.AddElement. The DOCX output is
' built by a separate report function run afterwards, and the user is told to start it.
Imports System.ComponentModel
Imports System.Drawing.Design
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices
'DocumentLock-Tr-Write
Imports Autodesk.AutoCAD.Runtime

Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOStringLib
Imports TORTERIO.CBox.CBoxToolsCAD
Imports TORTERIO.CBox.CBoxToolsCAD.CBoxConstants
Imports TORTERIO.CBox.CBoxToolsCAD.CBoxTypeConverters

''' <summary>
''' Lists table or dictionary names rather than testing single entities, so the entity-oriented
''' members inherited from CBoxBase_EntityList are stubbed or hidden.
''' </summary>
<Serializable()> Public Class AcScriptObjects_DWGSTRUCTURE_DwgDefinitionsList
    Inherits CBoxBase_EntityList

#Region "FuncVars"

    ''' <summary>
    ''' Holds the list type chosen in SymbTableRecordName. It is compared upper-cased against the
    ''' Case labels in executeFunction, and an unmatched value ends in the "No valid list-type"
    ''' message.
    ''' </summary>
    Private pSymbTableName As String = ""
    ''' <summary>
    ''' Raw exclude text as entered, already trimmed by its setter. It is split into an upper-cased
    ''' array on each run, so the stored text keeps the user's spelling.
    ''' </summary>
    Private pExcludeFilterStr As String = ""
    ''' <summary>
    ''' Raw include text, trimmed by its setter. When it is empty, every name not excluded is
    ''' listed.
    ''' </summary>
    Private pIncludeFilterStr As String = ""

#End Region

#Region "FuncInfo"

    ''' <summary>
    ''' Any language code not starting with "DE" falls back to English. The same test picks the text
    ''' in every localized member below.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemName() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Definitionen in DWG - Blocknamen, Layernamen, ..."
            Else
                Return "Definitions in DWG -Block-Names, Layer-Names, ..."
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                ' Prefixes the group name from AcScriptItemGroupName and a line feed, so the
                ' description starts with its group.
                Return AcScriptItemGroupName & ": " & vbLf & _
                "Definitionen in DWG - Blocknamen, Layernamen, ..."
            Else
                Return AcScriptItemGroupName & ": " & vbLf & _
                "Definitions in DWG -Block-Names, Layer-Names, ..."
            End If
        End Get
    End Property

    'Gruppenname CBox in anderer Sprache
    Public Overrides ReadOnly Property AcScriptItemGroupName() As String
        Get
            ' The group caption comes from CBoxGroupName_DWGSTRUCTURE indexed by the numeric
            ' language code, not the short code used elsewhere.
            Return CBoxGroupName_DWGSTRUCTURE(LanguageCodeAsInt)
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemEnabled() As Boolean
        Get
            ' Unconditionally enabled; whether the function may run is decided later by
            ' IsActivated in executeFunction.
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY() As String
        Get
            ' Shows the same text as AcScriptItemName.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Definitionen in DWG - Blocknamen, Layernamen, ..."
            Else
                Return "Definitions in DWG -Block-Names, Layer-Names, ..."
            End If
        End Get
    End Property

    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim strDescription As String = ""

        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            strDescription = "Diese Funktion listet Namen von SymbTableRecords, also Blocknamen, Layernamen, Textstilnamen, Bemaßungsstilnamen, Linientypen, ..."
            strDescription &= vbCrLf & "...ausgenommen den Namen, die in der Exclude-Liste angeführt sind."
            strDescription &= vbCrLf & ""
            ' Names the follow-up report function through the same group-name lookup, so the hint
            ' matches the localized menu entry.
            strDescription &= vbCrLf & "Diese Funktion sammelt die Prüfergebnisse in einem Protokollbuffer (im Memory), um diese auszugeben, muss die Funktion '" & CBoxGroupName_DWGSTRUCTURE(LanguageCodeAsInt) & " ==> Bericht erstellen/ausgeben (aus Protokollbuffer)' nachfolgend ausgeführt werden."
        Else
            strDescription = "This function lists names of symbol-table-records inside the dwg-file, block-names, layer-names, textstyle-names, dimensionstyle-name, linetypes, ..."
            strDescription &= vbCrLf & "...except those defined in the exclude-filter."
            strDescription &= vbCrLf & ""
            strDescription &= vbCrLf & "This function stores the analyzation results in a protocoll buffer (in memory), to export them into a word-file you have to run function '" & CBoxGroupName_DWGSTRUCTURE(LanguageCodeAsInt) & " ==> Report build/save (from protocoll buffer)' after this module here so you get the DOCX-file created."
        End If

        ' Both language branches produce four lines, the third empty.
        Return strDescription
    End Function

    Public Overrides ReadOnly Property DateFunctionIntroduction() As String
        Get
            Return "2020-04-15"
        End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionLastUpdate() As String
        Get
            Return "2022-08-30"
        End Get
    End Property

    ''' <summary>
    ''' The registration app name also appears in the "not activated" message built in
    ''' executeFunction.
    ''' </summary>
    Public Overrides ReadOnly Property TORTERIORegAppName() As String = "CBox_Advanced"
    Public Overrides ReadOnly Property TORTERIORegAppID() As String = "5930"

#End Region

#Region "Functionality"

    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim blnReturn As Boolean = False

        Try

            ' Nothing here can fail, so initialization succeeds on every call.
            blnReturn = True

        Catch ex As Exception

        End Try

        Return blnReturn
    End Function

    ''' <summary>
    ''' Returns True when a valid list type was processed and the report element was added. It
    ''' returns False when the module is not activated, when the list type matches no Case, or when
    ''' any step throws.
    ''' </summary>
    Public Overrides Function executeFunction(ByVal AcadDoc As Document) As Boolean
        Dim FctReturn As Boolean = True

        System.Diagnostics.Debug.Print("get asm start")
        Dim asmAct As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        System.Diagnostics.Debug.Print("get asm end")
        ' All work depends on this activation check of the executing assembly; otherwise an error
        ' message is added and False is returned.
        Dim isActRetVal As Boolean = IsActivated(asmAct)
        System.Diagnostics.Debug.Print("get activated end")

        If isActRetVal = True Then

            If FctReturn = True Then

                'create the exclude-filter as array from the pExcludeFilterString
                Dim strExcludeFilterArr() As String = New String() {}
                If pExcludeFilterStr.Trim.Length > 0 Then
                    ' Semicolons and commas are both accepted as separators. For example,
                    ' "a; b,c" becomes {"A","B","C"}. The result is upper-cased once here, so
                    ' it never has to be upper-cased per record.
                    strExcludeFilterArr = pExcludeFilterStr.Trim.ToUpper.Replace(";", ",").Split(",").Select(Function(s) s.Trim).ToArray
                End If

                'create the include-filter as array from the pIncludeFilterString
                Dim strIncludeFilterArr() As String = New String() {}
                ' Parsed the same way as the exclude list. Doubled separators leave empty entries,
                ' for example "A;;B" gives {"A","","B"}.
                If pIncludeFilterStr.Trim.Length > 0 Then
                    strIncludeFilterArr = pIncludeFilterStr.Trim.ToUpper.Replace(";", ",").Split(",").Select(Function(s) s.Trim).ToArray
                End If

                ' Declared outside the Try so the Finally block can release whatever was actually
                ' acquired, even when a later step throws.
                Dim Tr As Transaction = Nothing
                Dim DocLock As DocumentLock = Nothing

                Try

                    'Doc-lock organisieren
                    DocLock = AcadDoc.LockDocument()
                    'Transaktion erzeugen
                    Tr = AcadDoc.Database.TransactionManager.StartTransaction()

                    'die folgende Variable enthält alle Einträge für den Report entsprechend des Symbtablerecord-types
                    Dim ReportCont As New SortedList(Of String, String)

                    ' Exactly one of these two is set by the Select Case. Symbol tables are walked
                    ' by ObjectId, dictionaries by entry key.
                    Dim aSymbTab As SymbolTable = Nothing
                    Dim aDBDictionary As DBDictionary = Nothing

                    ' Only the labels below are recognised. Note the singular "LAYER" and the
                    ' hyphen in "REG-APPS".
                    Select Case pSymbTableName.ToUpper
                        Case "BLOCKS" 'BLOCKS
                            aSymbTab = Tr.GetObject(AcadDoc.Database.BlockTableId, OpenMode.ForRead)
                            'remark: add a wildcard in the exclude list to skip those blocks
                            'exclude blocks is set in cfg-file!

                            ReDim Preserve strExcludeFilterArr(strExcludeFilterArr.GetUpperBound(0) + 2)
                            ' Growing by two on an empty array works because GetUpperBound(0) is
                            ' -1. ReDim to upper bound 1 makes two slots, so "-1" writes index 0
                            ' and "-0" writes index 1. With one user entry, the new values land at
                            ' indexes 1 and 2.
                            strExcludeFilterArr(strExcludeFilterArr.GetUpperBound(0) - 1) = "*MODEL_SPACE"
                            strExcludeFilterArr(strExcludeFilterArr.GetUpperBound(0) - 0) = "*PAPER_SPACE*"

                        Case "DIMENSIONSTYLES" 'DIMENSIONSTYLES
                            aSymbTab = Tr.GetObject(AcadDoc.Database.DimStyleTableId, OpenMode.ForRead)
                        Case "LAYER" 'LAYERS
                            aSymbTab = Tr.GetObject(AcadDoc.Database.LayerTableId, OpenMode.ForRead)

                            'exclude standard-layers used for plotting
                            ReDim Preserve strExcludeFilterArr(strExcludeFilterArr.GetUpperBound(0) + 2)
                            ' Layer "0" and "DEFPOINTS" are always added to the exclusions,
                            ' whatever the user entered.
                            strExcludeFilterArr(strExcludeFilterArr.GetUpperBound(0) - 1) = "0"
                            strExcludeFilterArr(strExcludeFilterArr.GetUpperBound(0) - 0) = "DEFPOINTS"

                        Case "LINETYPES" 'LINTYPES
                            aSymbTab = Tr.GetObject(AcadDoc.Database.LinetypeTableId, OpenMode.ForRead)
                        Case "REG-APPS" 'REG-APPS
                            'remark: regapp with "*" in the name are internal-only

                            aSymbTab = Tr.GetObject(AcadDoc.Database.RegAppTableId, OpenMode.ForRead)

                            'exclude ACAD
                            ReDim Preserve strExcludeFilterArr(strExcludeFilterArr.GetUpperBound(0) + 1)
                            ' Growing by one puts "ACAD" in the last slot; an empty user list
                            ' gives a one-element array.
                            strExcludeFilterArr(strExcludeFilterArr.GetUpperBound(0) - 0) = "ACAD"

                        Case "TEXTSTYLES" 'TEXTSTYLES
                            aSymbTab = Tr.GetObject(AcadDoc.Database.TextStyleTableId, OpenMode.ForRead)
                        Case "UCS" 'UCS
                            aSymbTab = Tr.GetObject(AcadDoc.Database.UcsTableId, OpenMode.ForRead)
                        Case "VIEWS" 'VIEWS
                            aSymbTab = Tr.GetObject(AcadDoc.Database.ViewTableId, OpenMode.ForRead)

                        Case "GROUPS" 'GROUPS
                            ' Dictionary cases leave aSymbTab Nothing, so the ElseIf loop further
                            ' down reads their entry keys.
                            aDBDictionary = Tr.GetObject(AcadDoc.Database.GroupDictionaryId, OpenMode.ForRead)

                        Case "LAYOUTS" 'LAYOUTS
                            aDBDictionary = Tr.GetObject(AcadDoc.Database.LayoutDictionaryId, OpenMode.ForRead)
                        Case "MATERIALS" 'MATERIALS
                            aDBDictionary = Tr.GetObject(AcadDoc.Database.MaterialDictionaryId, OpenMode.ForRead)

                        Case "MLEADERSTYLES" 'MLEADERSTYLES
                            aDBDictionary = Tr.GetObject(AcadDoc.Database.MLeaderStyleDictionaryId, OpenMode.ForRead)
                        Case "MLSTYLES" 'MLSTYLES
                            aDBDictionary = Tr.GetObject(AcadDoc.Database.MLStyleDictionaryId, OpenMode.ForRead)

                    End Select


                    ' False only when the list type matched no Case; that path reports the bad
                    ' value and returns False.
                    If Not (aSymbTab Is Nothing) OrElse Not (aDBDictionary Is Nothing) Then
                        Dim sSymbTabRecName As String = ""

                        If Not (aSymbTab Is Nothing) Then
                            'get symbol-table records from symbol-table
                            For Each varId As ObjectId In aSymbTab
                                ' Invalid or erased ids are skipped before opening, so only live
                                ' records are listed.
                                If varId.IsValid = True AndAlso varId.IsErased = False Then
                                    Dim aSymbTabRec As SymbolTableRecord = Tr.GetObject(varId, OpenMode.ForRead)
                                    If Not (aSymbTabRec Is Nothing) Then
                                        sSymbTabRecName = aSymbTabRec.Name
                                        Dim blnEvalDwgDef As Boolean = True

                                        'check include-filter - if item fits, add it to the list...
                                        If blnEvalDwgDef = True Then
                                            ' An empty include array (upper bound -1) lets every
                                            ' name pass; otherwise the upper-cased name must match
                                            ' an include entry.
                                            If strIncludeFilterArr.GetUpperBound(0) < 0 Then
                                                blnEvalDwgDef = True
                                            Else
                                                If isStringPartOfList(sSymbTabRecName.ToUpper, strIncludeFilterArr, False) = True Then
                                                    blnEvalDwgDef = True
                                                Else
                                                    blnEvalDwgDef = False
                                                End If
                                            End If
                                        End If

                                        'if item is in exclude-filter, don't add it to the list...
                                        If blnEvalDwgDef = True Then
                                            ' Exclusion is checked after inclusion and wins. A
                                            ' name matching both lists is dropped.
                                            If strExcludeFilterArr.GetUpperBound(0) < 0 Then
                                                blnEvalDwgDef = True
                                            Else
                                                ' Names are upper-cased before the lookup and both
                                                ' filter arrays were upper-cased when built, so
                                                ' matching ignores case.
                                                If isStringPartOfList(sSymbTabRecName.ToUpper, strExcludeFilterArr, False) = True Then
                                                    blnEvalDwgDef = False
                                                Else
                                                    blnEvalDwgDef = True
                                                End If
                                            End If
                                        End If

                                        If blnEvalDwgDef = True Then
                                            ReportCont.Add(sSymbTabRecName.ToUpper, sSymbTabRecName)
                                        End If
                                    End If
                                End If
                            Next
                        ElseIf Not aDBDictionary Is Nothing Then
                            'get symbol-table records from specific dictionary
                            For Each aDBDictEntry As DBDictionaryEntry In aDBDictionary
                                Dim blnEvalDwgDef As Boolean = True
                                ' Dictionary entries are filtered by key only; the stored object
                                ' is never opened.
                                sSymbTabRecName = aDBDictEntry.Key
                                ' Same include rule as the symbol-table loop, written as an early
                                ' skip.
                                If strIncludeFilterArr.GetUpperBound(0) >= 0 AndAlso Not isStringPartOfList(sSymbTabRecName.ToUpper, strIncludeFilterArr, False) Then Continue For
                                If strExcludeFilterArr.GetUpperBound(0) < 0 Then
                                    blnEvalDwgDef = True
                                Else
                                    If isStringPartOfList(sSymbTabRecName.ToUpper, strExcludeFilterArr, False) = True Then
                                        blnEvalDwgDef = False
                                    Else
                                        blnEvalDwgDef = True
                                    End If
                                End If

                                If blnEvalDwgDef = True Then
                                    ReportCont.Add(sSymbTabRecName.ToUpper, sSymbTabRecName)
                                End If
                            Next
                        Else
                            'can't have both the symbol-table and the dictionary being nothing.
                        End If

                        '---
                        'write report
                        '1. create new dataset
                        Dim DsReport As New DataSet
                        'additional datatable
                        Dim DtReport As New DataTable("")
                        'additional Datacolumn
                        Dim DcReport As DataColumn
                        ' A single "Name" column holds one row per listed name, in the sorted
                        ' order of ReportCont.
                        DcReport = DtReport.Columns.Add("Name", GetType(String))
                        DcReport.Caption = "Name"
                        'additional Datatable to Dataset
                        DsReport.Tables.Add(DtReport)

                        ' An empty result still adds a report element, with an empty table and
                        ' bResultList False.
                        Dim bResultList As Boolean = ReportCont.Count > 0

                        ' Walking Values in SortedList order keeps the rows sorted by the
                        ' upper-cased keys.
                        Dim enReportCont As IEnumerator(Of String) = ReportCont.Values.GetEnumerator
                        While enReportCont.MoveNext
                            Dim strValue As String = enReportCont.Current
                            Dim DrReport As DataRow
                            DrReport = DtReport.NewRow
                            DrReport("Name") = strValue
                            DtReport.Rows.Add(DrReport)
                        End While

                        '...and add the element
                        WriteDoc.AddElement(Me, bResultList, ReportResultType, DsReport, ReportHeader, ReportDesc, ReportMaxDetailLines, Nothing, Nothing, Nothing, 100)

                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            TORTERIOAcConn.AcSendMessage("Bitte 'Bericht erstellen/ausgeben' starten, um die Ausgabe in DOCX zu starten.", True, False, True)
                        Else
                            TORTERIOAcConn.AcSendMessage("Please start 'Report build/save' to export the results into a DOCX-file.", True, False, True)
                        End If

                        'Return value
                        FctReturn = True

                    Else
                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            ' Echoes the stored list type so the user sees which value failed to
                            ' match.
                            TORTERIOAcConn.AcSendMessage("Kein gültiger Listentyp gewählt (" & pSymbTableName & ").", True, False, True)
                        Else
                            TORTERIOAcConn.AcSendMessage("No valid list-type selected (" & pSymbTableName & ").", True, False, True)
                        End If

                        'Return value
                        FctReturn = False

                    End If

                Catch ex As Exception
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        ' Any exception while opening tables, reading records or adding rows ends
                        ' here. The message is logged with the exception and the function returns
                        ' False.
                        TORTERIOMessaging.MessageAdd2("Fehler bei Evaluierung SymbTable/SymbTableRecord.", ex, MsgTypes.MsgError, False, Nothing)
                    Else
                        TORTERIOMessaging.MessageAdd2("Error evaluating SymbTable/SymbtableRecord.", ex, MsgTypes.MsgError, False, Nothing)
                    End If

                    FctReturn = False
                Finally
                    If Not (Tr Is Nothing) Then
                        ' Disposing the uncommitted transaction aborts it before the document lock
                        ' is released below.
                        Tr.Dispose()
                        Tr = Nothing
                    End If

                    If Not DocLock Is Nothing Then
                        DocLock.Dispose()
                    End If

                End Try
            End If

        Else

            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                ' Names the registration app and the executing assembly so the unactivated module
                ' can be identified.
                MessageAdd2("Modul nicht aktiviert (" & Me.TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly().GetName().Name & ").", Nothing, MsgTypes.MsgError, False, Nothing)
            Else
                MessageAdd2("Module not activated (" & Me.TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly().GetName().Name & ").", Nothing, MsgTypes.MsgError, False, Nothing)
            End If

            FctReturn = False
        End If

        Return FctReturn
    End Function

    'because this class defines a table and not individual entities this IF returns nothing (but must be implemented because it is a MustOverride)
    Public Overrides Function matchesToList(ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, ByRef DBEnt As DBObject) As Boolean

    End Function

    ''' <summary>
    ''' The value must equal one of the Case labels in executeFunction, ignoring case. For example,
    ''' "Layer" selects the layer table and also adds the "0" and "DEFPOINTS" exclusions.
    ''' </summary>
    <Browsable(True), DisplayName("List-Type"), Description("Type of definitions to be searched for. " & _
                 vbCrLf & "Typ der Definitionen, die durchsucht werden sollen."), Category("Function-Details"), _
        TypeConverter(GetType(CBoxTypeConverters.AcSymbolTableConverter))> _
    Public Property SymbTableRecordName() As String
        Get
            Return pSymbTableName
        End Get
        Set(ByVal value As String)
            ' Trimmed on set, so surrounding spaces never break the Case match.
            pSymbTableName = value.Trim
        End Set
    End Property

    ''' <summary>
    ''' Commas are accepted as separators as well as ';', because executeFunction turns ';' into ','
    ''' before splitting.
    ''' </summary>
    <Browsable(True), DisplayName("Include-Filter"), Description("This defines the names which should be listed, if emty then all names as selected which are not defined inside the exclude filter (wildchar allowed, multiple names separated by ';'). " & _
        vbCrLf & "Exclude-Filter, also Namen die gelistet werden sollen, wenn leer wird nur Exclude-Filter angewendet (Wildchar zulässig, Mehrfachangaben mit Strichpunkt ';' getrennt)."), _
    Category("Function-Details"), Editor(GetType(CBoxTypeConverters.FTextEditor_Separator1), GetType(UITypeEditor))>
    Public Property IncludeFilterStr() As String
        Get
            Return pIncludeFilterStr
        End Get
        Set(ByVal value As String)
            ' Trimmed on set, so whitespace-only input counts as empty and lets every name pass
            ' the include step.
            pIncludeFilterStr = value.Trim
        End Set
    End Property

    <Browsable(True), DisplayName("Exclude-Filter"), Description("This defines the names which should not be listed (wildchar allowed, multiple names separated by ';'). " & _
        vbCrLf & "Exclude-Filter, also Namen die nicht gelistet werden sollen (Wildchar zulässig, Mehrfachangaben mit Strichpunkt ';' getrennt)."), _
    Category("Function-Details"), Editor(GetType(CBoxTypeConverters.FTextEditor_Separator1), GetType(UITypeEditor))>
    Public Property ExcludeFilterStr() As String
        Get
            Return pExcludeFilterStr
        End Get
        Set(ByVal value As String)
            ' Trimmed on set. For block, layer and reg-app lists, fixed names are added to this
            ' list at run time.
            pExcludeFilterStr = value.Trim
        End Set
    End Property

    ''' <summary>
    ''' The inherited entity-selection and report settings below are hidden from the property grid;
    ''' this class filters only by the two name lists.
    ''' </summary>
    <Browsable(False)>
    Public Overrides Property LayerFilter() As String

    <Browsable(False)>
    Public Overrides Property ObjectTypeFilter() As String

    <Browsable(False)>
    Public Overrides Property ModelspaceOnly() As Boolean

    <Browsable(False)>
    Public Overrides Property ReportGroupBy() As String

    ''' <summary>
    ''' Though hidden, ReportResultType is still passed to WriteDoc.AddElement in executeFunction.
    ''' </summary>
    <Browsable(False)>
    Public Overrides Property ReportResultType() As CheckResult.ReportResultType

    <Browsable(False)>
    Public Overrides Property ReportHandleWithLink() As Boolean

    ''' <summary>
    ''' Screenshot options stay hidden because a list of names has no entity to capture.
    ''' </summary>
    <Browsable(False)>
    Public Overrides Property ReportScreenshot() As Boolean

    <Browsable(False)>
    Public Overrides Property ReportScreenshotSizePercent() As Integer

    <Browsable(False)>
    Public Overrides Property ReportScreenshotContrastPercent() As Integer

    <Browsable(False)>
    Public Overrides Property ReportScreenshotBrightnessPercent() As Integer

#End Region


End Class
