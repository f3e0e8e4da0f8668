' Builds a list of the font files a drawing uses and hands it to the report buffer as a two-column
' table of font and source. executeFunction always reads every text style's font file and big-font
' file. When ExtendedSearch is set, it also parses inline font codes in the contents of MText,
' multileader text, table cells and multiline block attributes, using getFontFromMTEXT2. Every
' candidate name is checked against the upper-cased ExcludeFilterStr patterns, and a SortedList
' keyed by myTextInfo.Key drops duplicates. The property-grid values must be set before
' executeFunction runs, and the buffered result only reaches a file through a separate report
' step.
#Region "Imports"

Imports System.ComponentModel
Imports System.Data
Imports System.Drawing

Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcConn
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

Imports CBoxToolsCAD.CBoxConstants
Imports CBoxToolsCAD.CBoxAcTools


#End Region

<Serializable()> Public Class AcScriptObjects_DWGSTRUCTURE_FontList
    Inherits CBoxBase_EntityList


#Region "Allgemeine ScriptItem-Angaben"

    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            ' A language code starting with "DE" in any case selects the German text, and every
            ' other code falls back to English; the other texts in this class use the same test.
            If languageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Definitionen in DWG - Fonts verwendet"
            Else
                Return "Definitions in DWG - Fonts used"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If languageCodeShort.ToUpper.StartsWith("DE") Then
                ' The description is the group name, a line break, and the same text that
                ' AcScriptItemName returns.
                Return AcScriptItemGroupName & ": " & vbNewLine & "Definitionen in DWG - Fonts verwendet"
            Else
                Return AcScriptItemGroupName & ": " & vbNewLine & "Definitions in DWG - Fonts used"
            End If
        End Get
    End Property


    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            Return CBoxConstants.CBoxGroupName_DWGSTRUCTURE(languageCodeAsInt)
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            If languageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Definitionen in DWG - Fonts verwendet"
            Else
                Return "Definitions in DWG - Fonts used"
            End If
        End Get
    End Property


    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim ReturnStr As String = ""
        If languageCodeShort.ToUpper.StartsWith("DE") Then
            ReturnStr = "Diese Funktion listet Fonts aus, die in der Zeichnung verwendet sind, standard nur die Fonts in Textstilen, extended auch mit MTEXT, mehrzeiligen Attributen, MLeader, Tabellen."
            ReturnStr &= vbNewLine & "...ausgenommen den Namen, die in der Exclude-Liste angeführt sind."
            ReturnStr &= vbNewLine

            ' The help text matches executeFunction, which only passes its table to
            ' WriteDoc.AddElement and writes no file itself.
            ReturnStr &= vbNewLine & "Diese Funktion sammelt die Prüfergebnisse in einem Protokollbuffer (im Memory), um diese auszugeben, muss die Funktion '" & CBoxConstants.CBoxGroupName_DWGSTRUCTURE(languageCodeAsInt) & " ==> Bericht erstellen/ausgeben (aus Protokollbuffer)' nachfolgend ausgeführt werden."

        Else
            ReturnStr = "This function lists names fonts used in the drawing file. Standard means list only fonts from text-styles, extended also scans MTEXT objects, multiline attributes, MLeader, Tables."
            ReturnStr &= vbNewLine & "...except those defined in the exclude-filter."
            ReturnStr &= vbNewLine

            ReturnStr &= vbNewLine & "This function stores the analyzation results in a protocoll buffer (in memory), to export them into a word-file you have to run function '" & CBoxConstants.CBoxGroupName_DWGSTRUCTURE(languageCodeAsInt) & " ==> Report build/save (from protocoll buffer)' after this module here so you get the DOCX-file created."
        End If


        Return ReturnStr

    End Function


    Public Overrides ReadOnly Property DateFunctionIntroduction As String
        Get
            Return "2020-04-20"
        End Get
    End Property
    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2022-08-30"
        End Get
    End Property

    ''' <summary>
    ''' This name appears in the "not activated" message that executeFunction produces when the
    ''' activation check fails.
    ''' </summary>
    Public Overrides ReadOnly Property TORTERIORegAppName As String = "CBox_Advanced"

    Public Overrides ReadOnly Property TORTERIORegAppID As String = "5930"


#End Region

#Region "Eigenschaften in Property-Grid"

    ''' <summary>
    ''' With the default False, only the text style table is scanned and all entity scanning is
    ''' skipped.
    ''' </summary>
    Private pExtendedSearch As Boolean = False

    <DisplayName("Extended search"),
        Description("MText, multiline attributes, multileader, tables should be scanned as well, FALSE means only text-styles are evaluated. " &
                    vbNewLine & "Bestimmt ob MTEXT, mehrzeilige Attribute, Multileader, Tabellen ebenfalls durchsucht werden sollen, FALSE bedeutet nur Liste der Textstile."),
        Category("Function-Details"),
        Browsable(True),
        DefaultValue(False)>
    Public Property ExtendedSearch As Boolean
        Get
            Return pExtendedSearch
        End Get
        Set(ByVal value As Boolean)
            pExtendedSearch = value
        End Set
    End Property



    ''' <summary>
    ''' The raw filter text; executeFunction splits it on ";" and "," each time it runs, so changes
    ''' take effect on the next run without any other step.
    ''' </summary>
    Private pExcludeFilterStr As String = ""

    <DisplayName("Exclude-Filter"),
        Description("This defines the names which should not be listed (wildchar allowed, multiple names separated by ';'). " &
                    vbNewLine & "Exclude-Filter, also Namen die nicht gelistet werden sollen (Wildchar zulässig, Mehrfachangaben mit Strichpunkt ';' getrennt)."),
        Category("Function-Details"),
        Browsable(True),
        Editor(GetType(CBoxTypeConverters.FTextEditor), GetType(Drawing.Design.UITypeEditor))>
    Public Property ExcludeFilterStr() As String
        Get
            Return pExcludeFilterStr
        End Get
        Set(ByVal value As String)
            ' The value is stored trimmed, so a filter made only of blanks counts as empty and
            ' excludes nothing.
            pExcludeFilterStr = value.Trim
        End Set
    End Property


#End Region


#Region "Funktion zur Initialisierung der Funktions-Bibliothek"

    ''' <summary>
    ''' wird immer aufgerufen, wenn ein Projekt neu geöffnet wird 
    ''' hier können alle notwendigen Initialisierungs-Schritte gemacht werden, die aufgrund
    ''' von Deserialisierten Daten gemacht werden müssen !!! diese Funktion muss im Konkreten
    ''' Scriptfunktionen gemacht werden !!!
    ''' diese Funktion wird NUR aufgerufen, wenn ein Projekt deserialisiert geladen wird ! 
    ''' (d.h. vom CAD-Datei)
    ''' </summary>
    ''' <param name="Path">der Programmpfad, wo die Assembly gefunden werden kann - kann übergeben, muss aber nicht !!!</param>
    ''' <returns>TRUE/FALSE</returns>
    ''' <remarks></remarks>
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        ' Nothing in this class depends on deserialized state, so the Try block only sets success
        ' and the method returns True.
        Dim ReturnValue As Boolean = False

        Try

            ReturnValue = True

        Catch ex As Exception

        End Try

        Return ReturnValue

    End Function


#End Region

#Region "Funktions-Routine"


    Public Overrides Function executeFunction(ByVal AcadDoc As Document) As Boolean
        Dim result As Boolean = True
        ' The executing assembly is passed to the activation check; if that check fails, no
        ' drawing data is read and the method returns False.
        Dim thisAssy As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly

        If IsActivated(thisAssy) Then


            ' Keys combine the font name and the source label, so one font appears once per
            ' source. For example, ARIAL found in MText and in a Table gives two rows. The sorted
            ' list also fixes the row order of the report.
            Dim myTextInfoList As New SortedList(Of String, myTextInfo)

            If result Then
                Dim ExcludeFilterArrU() As String = {}
                ' Both ";" and "," separate names, so "arial*; txt" becomes {"ARIAL*", "TXT"}. The
                ' filter is upper-cased here and every candidate is upper-cased before the check,
                ' so case never decides a match. An empty filter leaves the array empty.
                If pExcludeFilterStr.Trim.Length > 0 Then
                    ExcludeFilterArrU = pExcludeFilterStr.Trim.ToUpper.Replace(";", ",").Split(","c).Select(Function(s) s.Trim).ToArray
                End If

                Dim tr As Transaction = Nothing
                Dim doclock As DocumentLock = Nothing
                Try

                    ' The document is locked before the transaction starts. The Finally block
                    ' disposes the transaction first and then the lock. Nothing is opened for
                    ' write, so disposing the transaction without Commit leaves the drawing
                    ' unchanged.
                    doclock = AcadDoc.LockDocument
                    tr = AcadDoc.Database.TransactionManager.StartTransaction()


                    'EntityTable holen
                    Dim styTab As TextStyleTable = tr.GetObject(AcadDoc.Database.TextStyleTableId, OpenMode.ForRead)

                    ' The IsValid/IsErased test skips records that symbol table iteration can
                    ' still return after they were erased.
                    For Each styId As ObjectId In styTab
                        If styId.IsValid AndAlso Not styId.IsErased Then
                            Dim styTabRec As TextStyleTableRecord = tr.GetObject(styId, OpenMode.ForRead)
                            ' The whole file name, upper-cased, is checked against the filter. The
                            ' row keeps the name in its stored case, so two styles whose file
                            ' names differ only in case can produce two rows.
                            If Not isStringPartOfList(styTabRec.FileName.ToUpper,
                                                          ExcludeFilterArrU, False) Then
                                Dim ThisInfo As New myTextInfo(styTabRec.FileName, "Textstyle")
                                ' Several styles that share one font file collapse into a single
                                ' "Textstyle" row through this key check.
                                If Not myTextInfoList.ContainsKey(ThisInfo.Key) Then myTextInfoList.Add(ThisInfo.Key, ThisInfo)
                            End If
                            ' Big fonts are only considered when the style names one; a blank
                            ' big-font name adds no row.
                            If Not String.IsNullOrWhiteSpace(styTabRec.BigFontFileName) Then
                                If Not isStringPartOfList(styTabRec.BigFontFileName.ToUpper,
                                                          ExcludeFilterArrU, False) Then
                                    Dim ThisInfo As New myTextInfo(styTabRec.BigFontFileName, "Textstyle-BigFont")
                                    If Not myTextInfoList.ContainsKey(ThisInfo.Key) Then myTextInfoList.Add(ThisInfo.Key, ThisInfo)
                                End If
                            End If
                        End If
                    Next

                    'entity-Pruefung
                    If pExtendedSearch Then
                        'MTEXT
                        Dim MtextSelSet As SelectionSet = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByObjectType(AcadDoc.Editor, "MTEXT", "*", False, False, "")
                        ' A selection set that is Nothing and one that is empty both skip the
                        ' MText pass without an error.
                        If Not MtextSelSet Is Nothing Then
                            If MtextSelSet.GetObjectIds.Length > 0 Then
                                Dim mtextIds() As ObjectId = MtextSelSet.GetObjectIds
                                For Each mtextId As ObjectId In mtextIds
                                    If Not mtextId.IsValid OrElse mtextId.IsErased Then Continue For
                                    Dim mtextDBObj As MText = tr.GetObject(mtextId, OpenMode.ForRead)
                                    ' Contents holds the text with its inline formatting codes,
                                    ' which is all the parser needs. The font that the MText gets
                                    ' from its own text style is not in Contents and is covered
                                    ' only by the text-style pass.
                                    getFontFromMTEXT2(mtextDBObj.Contents, "MText", ExcludeFilterArrU, myTextInfoList)
                                Next
                            End If
                        End If

                        'MULTILEADERS
                        Dim multiLeaderSelSet As SelectionSet = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByObjectType(AcadDoc.Editor, "MULTILEADER", "*", False, False, "")
                        If Not multiLeaderSelSet Is Nothing Then
                            ' Count and GetObjectIds.Length give the same number here, so this
                            ' test matches the emptiness check used for MText.
                            If multiLeaderSelSet.Count > 0 Then
                                Dim ObjIds() As ObjectId = multiLeaderSelSet.GetObjectIds
                                For Each ThisObjId As ObjectId In ObjIds
                                    If Not ThisObjId.IsValid OrElse ThisObjId.IsErased Then Continue For
                                    Dim ThisMLead As MLeader = tr.GetObject(ThisObjId, OpenMode.ForRead)
                                    ' The copy the leader hands out is disposed after reading.
                                    Using mtextDBObj As MText = ThisMLead.MText
                                        ' A multileader whose content is not MText yields no MText
                                        ' object, and the Nothing check skips it.
                                        If Not mtextDBObj Is Nothing Then getFontFromMTEXT2(mtextDBObj.Contents, "MLeader", ExcludeFilterArrU, myTextInfoList)
                                    End Using
                                Next
                            End If
                        End If

                        'TABLES----------------------
                        Dim tableSelSet As SelectionSet = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByObjectType(AcadDoc.Editor, "ACAD_TABLE", "*", False, False, "")
                        If Not tableSelSet Is Nothing Then
                            If tableSelSet.Count > 0 Then
                                Dim tableIds() As ObjectId = tableSelSet.GetObjectIds
                                For Each tableId As ObjectId In tableIds
                                    If Not tableId.IsValid OrElse tableId.IsErased Then Continue For
                                    Dim tableDBObj As Table = tr.GetObject(tableId, OpenMode.ForRead)
                                    ' Every cell is visited, row by row, and a blank cell text is
                                    ' skipped before parsing.
                                    For I As Integer = 0 To tableDBObj.Rows.Count - 1
                                        For J As Integer = 0 To tableDBObj.Columns.Count - 1
                                            Dim tableCell As Cell = tableDBObj.Cells(I, J)
                                            Dim cellTextStr As String = tableCell.TextString
                                            If Not String.IsNullOrWhiteSpace(cellTextStr) Then
                                                getFontFromMTEXT2(cellTextStr, "Table", ExcludeFilterArrU, myTextInfoList)
                                            End If
                                        Next
                                    Next
                                Next
                            End If
                        End If

                        'BLOCK-attribute
                        Dim blockTable As BlockTable = tr.GetObject(AcadDoc.Database.BlockTableId, OpenMode.ForRead)
                        ' Only block definitions are searched for multiline attributes. Proxies,
                        ' external and overlay references, and layout blocks are left out by the
                        ' condition below.
                        For Each btrId As ObjectId In blockTable
                            If btrId.IsValid AndAlso Not btrId.IsErased Then
                                Dim btr As BlockTableRecord = tr.GetObject(btrId, OpenMode.ForRead)
                                If Not btr.IsAProxy _
                                        AndAlso Not btr.IsFromExternalReference _
                                        AndAlso Not btr.IsFromOverlayReference _
                                        AndAlso Not btr.IsLayout Then
                                    For Each enId As ObjectId In btr
                                        ' The DXF name is tested before GetObject, so only
                                        ' attribute definitions are opened, not every entity in
                                        ' the block.
                                        If enId.IsValid AndAlso Not enId.IsErased AndAlso enId.ObjectClass.DxfName = "ATTDEF" Then
                                            Dim attDef As AttributeDefinition = tr.GetObject(enId, OpenMode.ForRead)
                                            ' One multiline attribute definition is enough to scan
                                            ' all attribute references of every insert of this
                                            ' block. Exit For then stops the definition loop, so a
                                            ' block with several such definitions is not scanned
                                            ' once per definition.
                                            If attDef.IsMTextAttributeDefinition Then
                                                ' The two True arguments request direct references
                                                ' only and force validity of the returned ids.
                                                For Each brc As ObjectId In btr.GetBlockReferenceIds(True, True)
                                                    If brc.IsValid AndAlso Not brc.IsErased Then
                                                        Dim bref As BlockReference = tr.GetObject(brc, OpenMode.ForRead)
                                                        For Each arId As ObjectId In bref.AttributeCollection
                                                            If Not arId.IsValid OrElse arId.IsErased Then Continue For
                                                            Dim attRef As AttributeReference = tr.GetObject(arId, OpenMode.ForRead)
                                                            ' Single-line attributes are skipped, because they
                                                            ' carry no inline font codes worth parsing here.
                                                            If attRef.IsMTextAttribute Then
                                                                Using attMText As MText = attRef.MTextAttribute
                                                                    ' The source label contains the block name, so a
                                                                    ' font used in two different blocks gives one row
                                                                    ' per block.
                                                                    getFontFromMTEXT2(attMText.Contents, "BLOCK '" & btr.Name & "'", ExcludeFilterArrU, myTextInfoList)
                                                                End Using
                                                            End If
                                                        Next
                                                    End If
                                                Next
                                                Exit For

                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        Next


                    End If


                    ' The DataSet holds a single table. The column names Name and UsedIn are the
                    ' keys used when filling rows, and the captions serve as display headers.
                    Dim DS As New DataSet
                    Dim DT As New DataTable("")
                    Dim DC1 As DataColumn = DT.Columns.Add("Name", GetType(String))
                    DC1.Caption = "Font"
                    Dim DC2 As DataColumn = DT.Columns.Add("UsedIn", GetType(String))
                    DC2.Caption = "Used in"

                    DS.Tables.Add(DT)

                    ' The show flag passed to AddElement is True only when at least one font was
                    ' collected; an empty result still passes the empty table.
                    Dim cBox_show As Boolean = False
                    If myTextInfoList.Count > 0 Then
                        cBox_show = True
                    End If

                    ' Rows follow the key order of the sorted list, which is font name first and
                    ' source second.
                    For Each ThisObj As myTextInfo In myTextInfoList.Values
                        Dim DR As DataRow = DT.NewRow
                        DR.Item("Name") = ThisObj.pFontName
                        DR.Item("UsedIn") = ThisObj.pFontUsedIn
                        DT.Rows.Add(DR)
                    Next


                    ' The element is buffered here; the DOCX is only produced later by the report
                    ' function named in the message below.
                    WriteDoc.AddElement(Me, cBox_show,
                                        ReportResultType, DS, ReportHeader, ReportDesc,
                                        ReportMaxDetailLines, Nothing, Nothing, Nothing, 100)

                    If languageCodeShort.ToUpper.StartsWith("DE") Then
                        AcSendMessage("Bitte 'Bericht erstellen/ausgeben' starten, um die Ausgabe in DOCX zu starten.", True, False, True)
                    Else
                        AcSendMessage("Please start 'Report build/save' to export the results into a DOCX-file.", True, False, True)
                    End If


                    ' result is already True on this path, so this line only confirms success
                    ' after the report element was added.
                    result = True

                Catch ex As Exception
                    ' Any failure while reading the drawing ends up here. Because AddElement comes
                    ' after all the scanning, a failure during scanning means no report element is
                    ' added, and the method returns False.
                    If languageCodeShort.ToUpper.StartsWith("DE") Then
                        MessageAdd2("Fehler bei Evaluierung SymbTable/SymbTableRecord.", ex, MsgTypes.Undefined, False, Nothing)
                    Else
                        MessageAdd2("Error evaluating SymbTable/SymbtableRecord.", ex, MsgTypes.Undefined, False, Nothing)
                    End If
                    result = False
                Finally
                    ' The transaction is disposed whether the run succeeds or fails, and the
                    ' reference is cleared before the lock is released.
                    If Not tr Is Nothing Then
                        tr.Dispose()
                        tr = Nothing
                    End If
                    If Not doclock Is Nothing Then doclock.Dispose()
                End Try
            End If


        Else

            ' The module name and assembly name in this message identify which activation check
            ' failed.
            If languageCodeShort.ToUpper.StartsWith("DE") Then
                MessageAdd2("Modul nicht aktiviert (" & TORTERIORegAppName & "/" &
                            System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").", Nothing, MsgTypes.Undefined, False, Nothing)
            Else
                MessageAdd2("Module not activated (" & TORTERIORegAppName & "/" &
                            System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").", Nothing, MsgTypes.Undefined, False, Nothing)

            End If
            result = False
        End If


        Return result
    End Function

    ''' <summary>
    ''' Splits the upper-cased text at every "\FCHARSET" marker. For each piece after the first that
    ''' contains ";", it takes the characters from the second position up to the first ";" as the
    ''' font name. That name is then filtered and added like the others.
    ''' </summary>
    Private Function getFontFromMTEXT(ContentRTF As String, TextType As String,
                                 ByRef ExcludeFilterArrU() As String,
                                 ByRef FontList As SortedList(Of String, myTextInfo)) As Boolean
        Dim result As Boolean = True


        ' Upper-casing first makes the split marker match whatever case the marker has in the
        ' text. It also means any names taken from the pieces come out upper-case.
        Dim myCont = Split(ContentRTF.ToUpper, "\FCHARSET")
        For I As Integer = 1 To myCont.Length - 1
            Dim mytextPart As String = myCont(I)


            'FCHARSET0;Arial Unicode MS|c1;\fcharset1}
            If mytextPart.Contains(";") Then
                Dim FontName As String = Mid(mytextPart, 2, mytextPart.IndexOf(";") - 1).Trim
                If Not (isStringPartOfList(FontName.ToUpper, ExcludeFilterArrU, False)) Then
                    Dim TextInfo As New myTextInfo(FontName, TextType)
                    If Not FontList.ContainsKey(TextInfo.Key()) Then FontList.Add(TextInfo.Key, TextInfo)
                End If
            End If
        Next


        Return result
    End Function

    ''' <summary>
    ''' Finds inline font switches by splitting the upper-cased text at "\F". For example,
    ''' "{\fArial|b0|i0|c0|p34;Hi}" splits into "{" and "ARIAL|B0|I0|C0|P34;HI}", and the text
    ''' before "|" gives ARIAL. A shape-font code such as "\Ftxt.shx;abc" has no "|", so the text
    ''' before ";" gives TXT.SHX.
    ''' </summary>
    Private Function getFontFromMTEXT2(ContentStr As String, TextType As String,
                                 ByRef ExcludeFilterArrU() As String,
                                 ByRef FontList As SortedList(Of String, myTextInfo)) As Boolean
        Dim result As Boolean = True

        'z.B. bei MTEXT: {\f1|b0|i0|c1|p49;'2\W0.7;0'7"}
        'z.B. bei MTEXT - Textstyle (unformatiert)
        Dim myCont = Split(ContentStr.ToUpper, "\F")
        For I As Integer = 1 To myCont.Length - 1
            ' The piece before the current one is kept to detect a backslash that escapes the
            ' split marker.
            Dim mytextPartBefore As String = myCont(I - 1)

            'Textstyle (unformatiert)
            If mytextPartBefore.EndsWith("\") Then Continue For
            Dim mytextPart As String = myCont(I)

            'spezielle Font-Sequenz
            If mytextPart.Contains("|") Then
                ' Mid is 1-based and IndexOf is 0-based, so a length of IndexOf("|") takes exactly
                ' the characters before the first "|". A "|" at the very start therefore yields an
                ' empty name.
                Dim FontName As String = Mid(mytextPart, 1, mytextPart.IndexOf("|")).Trim
                If Not (isStringPartOfList(FontName.ToUpper, ExcludeFilterArrU, False)) Then
                    Dim TextInfo As New myTextInfo(FontName, TextType)
                    If Not FontList.ContainsKey(TextInfo.Key) Then FontList.Add(TextInfo.Key, TextInfo)
                End If

            ElseIf mytextPart.Contains(";") Then
                ' A piece that contains neither "|" nor ";" adds nothing. When both are present,
                ' the "|" branch wins even if ";" comes first.
                Dim FontName As String = Mid(mytextPart, 1, mytextPart.IndexOf(";")).Trim
                If Not (isStringPartOfList(FontName.ToUpper, ExcludeFilterArrU, False)) Then
                    Dim TextInfo As New myTextInfo(FontName, TextType)
                    If Not FontList.ContainsKey(TextInfo.Key) Then FontList.Add(TextInfo.Key, TextInfo)
                End If
            End If
        Next
        '{\ACGsDoc Id="3910a5f9"}{\f5|b0|i0|c1|p18;0.7000}{\f2|'
        '{\f1|b0|i0|c1|p49;'2\W0.7;0'7"}

        Return result
    End Function


    ''' <summary>
    ''' Returns False for every object, so nothing is collected through this per-entity path; all
    ''' collecting happens in executeFunction.
    ''' </summary>
    Public Overrides Function matchesToList(ByRef TrAct As Transaction, ByRef DBEnt As DBObject) As Boolean
        Return False
    End Function


#End Region


#Region "Funktions-Klasse"


#Region "local functions/sub's"

    ''' <summary>
    ''' Holds one result row, the font name and the source label, together with the key used to
    ''' deduplicate rows.
    ''' </summary>
    Private Class myTextInfo

        ''' <summary>
        ''' The name is stored as found: in its stored case for text styles, and upper-cased for
        ''' names taken from inline font codes.
        ''' </summary>
        Friend pFontName As String = ""
        Friend pFontUsedIn As String = ""

        Friend Sub New(FontName As String, FontUsedIn As String)
            pFontName = FontName
            pFontUsedIn = FontUsedIn
        End Sub


        ''' <summary>
        ''' For example, ARIAL with source MText gives "ARIAL|||MText"; the three bars keep the name
        ''' and the source apart in the key.
        ''' </summary>
        Friend Function Key() As String
            Return pFontName & "|||" & pFontUsedIn
        End Function

    End Class

#End Region


#End Region ' Funktions-Klasse


End Class
