' Compares named definitions in the active drawing against a template DWG and collects the
' mismatches for a report. executeFunction validates the options and the template path, loads the
' template into a side database, then runs each enabled comparison: block definitions, layers,
' text styles and linetypes. Each comparison opens one read transaction per database, builds a
' dictionary of table records keyed by uppercase name through a matching helper, and hands matched
' pairs to a per-record comparer. Every finding is added both as a text line to a returned list
' and as a row to one shared DataTable, so the two stay in step. The property-grid options at the
' end set the private fields that the comparisons read.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOTools
Imports System.Reflection
Imports Autodesk.AutoCAD.GraphicsInterface
Imports Autodesk.AutoCAD.GraphicsSystem
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.ComponentModel.Design

''' <summary>
''' Check module run against a document through executeFunction; its option properties are edited in
''' a property grid and stored in the private fields below, so those fields hold the whole
''' configuration of one check.
''' </summary>
<Serializable()>
Public Class AcScriptObjects_DwgStructureCompare01
Inherits CBoxBase

#Region "Private Properties"
    ''' <summary>
    ''' Comparison switches: executeFunction refuses to run when all five of them (including
    ''' pLinetypesCompare) are False. Only the block comparison is on by default.
    ''' </summary>
    Private pBlockDefCompare As Boolean = True
    Private pLayerDefCompare As Boolean = False
    Private pDimStyleCompare As Boolean = False
    Private pTextStyleCompare As Boolean = False
    ''' <summary>
    ''' Full path of the reference drawing; executeFunction requires it to be non-empty, end in .DWG
    ''' (any case) and exist on disk before anything is compared.
    ''' </summary>
    Private pTemplateFullFileName As String = ""
    ''' <summary>
    ''' Distance limit used only for point-to-point checks in compareBlockDefs_compareEnts; at the
    ''' default 0.0 two points must coincide exactly to match. The GeomTolerance setter keeps it at
    ''' zero or above.
    ''' </summary>
    Private pTolerance As Double = 0.0

    ''' <summary>
    ''' Semicolon-separated layer names to skip; compareLayerDefs_getLayTabRecs matches each layer
    ''' as a whole entry, ignoring case, so "SHADE" does not exclude "SHADE2".
    ''' </summary>
    Private pLayersToIgnore As String = "AME_FRZ;DEFPOINTS;SHADE"
    ''' <summary>
    ''' Per-property switches read by compareLayerDefs_compareLayer; each one enables one layer
    ''' property check.
    ''' </summary>
    Private pLayerCompare_On As Boolean = True
    Private pLayerCompare_Freeze As Boolean = True
    Private pLayerCompare_Color As Boolean = True
    Private pLayerCompare_Linetype As Boolean = True
    Private pLayerCompare_Lineweight As Boolean = True
    Private pLayerCompare_Transparency As Boolean = True
    Private pLayerCompare_NoPlot As Boolean = True
    Private pLayerCompare_Lock As Boolean = True
    ''' <summary>
    ''' Semicolon-separated text style names to skip, matched the same way as pLayersToIgnore; empty
    ''' means every text style is compared.
    ''' </summary>
    Private pTextstylesToIgnore As String = ""
    ''' <summary>
    ''' Has no initializer, so it starts as False and the linetype comparison stays off until the
    ''' property is set.
    ''' </summary>
    Private pLinetypesCompare As Boolean
    ''' <summary>
    ''' Semicolon-separated linetype names to skip; empty means every linetype is compared.
    ''' </summary>
    Private pLinetypesToIgnore As String = ""

    ''' <summary>
    ''' Report settings passed unchanged to WriteDoc.AddElement when differences are found; this
    ''' class does not read them itself.
    ''' </summary>
    Private pReportHeader As String = ""
    Private pReportDesc As String = ""
    Private pReportMaxDetailLines As Integer = 0
    ''' <summary>
    ''' Starts as NA until the user picks a result type in the property grid.
    ''' </summary>
    Private pReportResultType As CheckResult.ReportResultType = CheckResult.ReportResultType.NA
#End Region

#Region "Config-Functions Public"
    ''' <summary>
    ''' Name shown for the module: German when the short language code starts with "DE", English
    ''' otherwise.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Definitionen in DWG - Vergleich (Stile und Definitionen)"
            Else
                Return "Definitions in DWG - compare structure (Styles and Definitions)"
            End If
        End Get
    End Property
    ''' <summary>
    ''' Prefixes the group name and a line break to a one-sentence description in the active
    ''' language.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return AcScriptItemGroupName + ": " + vbCrLf + "Überprüft Stile (Textstile) sowie Definitionen (Block, Layer), ob diese mit den Einstellungen einer Zeichnungsvorlage übereinstimmen."
            Else
                Return AcScriptItemGroupName + ": " + vbCrLf + "Verify styles (text-styles) as well as definitions (block- and layer-definitions) in the current dwg-file if they match to the same objects in a template."
            End If
        End Get
    End Property
    ''' <summary>
    ''' Group name is looked up by numeric language code, so every module in the same group shows
    ''' the same heading.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_DWGSTRUCTURE(LanguageCodeAsInt)
        End Get
    End Property
    ''' <summary>
    ''' Fixed to True, so this module is never shown as disabled.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Same text as AcScriptItemName in both languages.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Definitionen in DWG - Vergleich (Stile und Definitionen)"
            Else
                Return "Definitions in DWG - compare structure (Styles and Definitions)"
            End If
        End Get
    End Property
    ''' <summary>
    ''' Builds the long help text: a description, a blank line, then a note naming the follow-up
    ''' report function of the same group, in German or English depending on the language code.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim strTxt As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            strTxt = "Diese Funktion Überprüft Stile (Textstile) sowie Definitionen (Block, Layer), ob diese mit den Einstellungen einer Zeichnungsvorlage übereinstimmen."
            strTxt += vbCrLf
            strTxt += vbCrLf + "Diese Funktion sammelt die Prüfergebnisse im Speicher, um diese auszugeben, muss die Funktion '" & CBoxToolsCAD.CBoxConstants.CBoxGroupName_DWGSTRUCTURE(LanguageCodeAsInt) & " ==> Bericht erstellen/ausgeben (aus vorhergehenden Tests)' nachfolgend ausgeführt werden."
        Else
            strTxt = "This function verifies styles (text-styles) as well as definitions (block- and layer-definitions) in the current dwg-file if they match to the same objects in a template."
            strTxt += vbCrLf
            strTxt += vbCrLf + "This function stores the analyzation results in the memory, to export them into a word-file you have to run function '" & CBoxToolsCAD.CBoxConstants.CBoxGroupName_DWGSTRUCTURE(LanguageCodeAsInt) & " ==> Report build/save (from previous tests)' after this module here so you get the DOCX-file created."
        End If
        Return strTxt
    End Function
    ''' <summary>
    ''' Returns a fixed semicolon-separated pattern list, one entry ending in an asterisk wildcard.
    ''' </summary>
    Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
        Get
            Return "TORTERIO_*;ELTATIA"
        End Get
    End Property
    ''' <summary>
    ''' Returns a fixed yyyy-MM-dd string.
    ''' </summary>
    Public Overrides ReadOnly Property DateFunctionIntroduction() As String
        Get
            Return "2018-04-01"
        End Get
    End Property
    ''' <summary>
    ''' Returns a fixed yyyy-MM-dd string.
    ''' </summary>
    Public Overrides ReadOnly Property DateFunctionLastUpdate() As String
        Get
            Return "2020-05-02"
        End Get
    End Property
    ''' <summary>
    ''' Nothing inside the Try can throw, so this always returns True.
    ''' </summary>
    Public Overrides Function initAssembly(Path As String) As Boolean
        Dim blnReturn As Boolean = False
        Try
            'initialization successful:
            blnReturn = True
        Catch ex As Exception
            'could not initialize, stay locked
        End Try
        Return blnReturn
    End Function
    ''' <summary>
    ''' Runs the check: validates the options, loads the template, runs each enabled comparison and
    ''' sends any findings to WriteDoc. Returns True only when validation passed and no comparison
    ''' reported anything. It returns False on an invalid setup, on an unexpected exception, and
    ''' also when differences were found, so that the user can adjust the values.
    ''' </summary>
    Public Overrides Function executeFunction(Doc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean
        Dim blnReturn As Boolean = True
        ' One shared result table that all comparers fill; its name is used when the table is
        ' added to the report DataSet.
        Dim tblNonModalResults As New System.Data.DataTable("ErrOutput")
        ' Declared outside the Try so that the Finally block can dispose it whichever branch ran.
        Dim dbTemplate As Database = Nothing
        Try
            'start function
            Dim lstErrs As New List(Of String)
            ' Validation runs as an ElseIf chain, so only the first failing rule is reported and
            ' the later rules are not checked.
            If Not pBlockDefCompare AndAlso Not pLayerDefCompare AndAlso Not pDimStyleCompare AndAlso Not pTextStyleCompare AndAlso Not pLinetypesCompare Then
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOMessaging.MessageAdd2("Keine der Prüfoptionen gewählt, Funktion abgebrochen.", Nothing, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                Else
                    TORTERIOMessaging.MessageAdd2("None of the Compare-Options chosen, function cancelled.", Nothing, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                End If
                blnReturn = False
            ElseIf String.IsNullOrEmpty(pTemplateFullFileName) Then
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOMessaging.MessageAdd2("Keine Angabe für 'Template Filename' gesetzt, Funktion abgebrochen.", Nothing, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                Else
                    TORTERIOMessaging.MessageAdd2("No value for 'Template Filename' defined, function cancelled.", Nothing, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                End If
                blnReturn = False
            ElseIf Not pTemplateFullFileName.ToUpper.EndsWith(".DWG") Then
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOMessaging.MessageAdd2("Angabe für 'Template Filename' ungültig (keine DWG-Datei), Funktion abgebrochen.", Nothing, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                Else
                    TORTERIOMessaging.MessageAdd2("Value for 'Template Filename' not valid (not a dwg-file), function cancelled.", Nothing, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                End If
                blnReturn = False
            ElseIf Not My.Computer.FileSystem.FileExists(pTemplateFullFileName) Then
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOMessaging.MessageAdd2("Angabe für 'Template Filename' ungültig (Datei existiert nicht), Funktion abgebrochen.", Nothing, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                Else
                    TORTERIOMessaging.MessageAdd2("Value for 'Template Filename' not valid (file does not exist), function cancelled.", Nothing, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                End If
                blnReturn = False
            Else
                'File Exists, open as new Database for read:
                Try
                    ' Creates an empty database with no default drawing contents and no document
                    ' attached, so ReadDwgFile can fill it without opening the template in the
                    ' editor.
                    dbTemplate = New Database(False, True)
                    ' Opens read-only with full sharing and allows code-page conversion; the empty
                    ' string is passed as the password.
                    dbTemplate.ReadDwgFile(pTemplateFullFileName, FileOpenMode.OpenForReadAndAllShare, True, "")
                    ' Loads everything into memory and releases the file, so the template's table
                    ' records can be read after this point.
                    dbTemplate.CloseInput(True)
                Catch ex As Exception
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIOMessaging.MessageAdd2("Fehler beim Öffnen der Zeichnungsvorlage, Funktion abgebrochen.", ex, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                    Else
                        TORTERIOMessaging.MessageAdd2("Error opening template file, function cancelled.", ex, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                    End If
                    blnReturn = False
                End Try
            End If
            'perform comparisions:
            If blnReturn AndAlso dbTemplate IsNot Nothing Then
                'create columns for table:
                tblNonModalResults.Columns.Add("Source", GetType(String))
                ' The column order Source, Type, Name, Err matches the argument order of every
                ' DestTable.Rows.Add call in the comparers.
                tblNonModalResults.Columns.Add("Type", GetType(String))
                tblNonModalResults.Columns.Add("Name", GetType(String))
                tblNonModalResults.Columns.Add("Err", GetType(String))
                'results into lstErrs:
                If pBlockDefCompare Then
                    ' Each comparer gets the live document database first and the template second;
                    ' the comparers label findings on that basis (CurrentDWG versus template).
                    Dim lstReturn As List(Of String) = compareBlockDefs(Doc.Database, dbTemplate, tblNonModalResults)
                    If lstReturn IsNot Nothing AndAlso lstReturn.Count > 0 Then lstErrs.AddRange(lstReturn)
                End If
                ' Only layers are compared here; the individual layer properties checked are
                ' chosen by the pLayerCompare_* switches.
                If pLayerDefCompare Then
                    Dim lstReturn As List(Of String) = compareLayerDefs(Doc.Database, dbTemplate, tblNonModalResults)
                    If lstReturn IsNot Nothing AndAlso lstReturn.Count > 0 Then lstErrs.AddRange(lstReturn)
                End If
                ' No comparison runs for dimension styles; only an error message is posted and the
                ' run continues.
                If pDimStyleCompare Then
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIOMessaging.MessageAdd2("Vergleich Bemaßungsstile noch nicht unterstützt", Nothing, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                    Else
                        TORTERIOMessaging.MessageAdd2("Comparing Dimstyles not supported yet", Nothing, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                    End If
                End If
                ' Text styles listed in pTextstylesToIgnore are skipped in both databases.
                If pTextStyleCompare Then
                    Dim lstReturn As List(Of String) = compareTextstyles(Doc.Database, dbTemplate, tblNonModalResults)
                    If lstReturn IsNot Nothing AndAlso lstReturn.Count > 0 Then lstErrs.AddRange(lstReturn)
                End If
                ' Linetypes listed in pLinetypesToIgnore are skipped in both databases.
                If pLinetypesCompare Then
                    Dim lstReturn As List(Of String) = compareLinetypes(Doc.Database, dbTemplate, tblNonModalResults)
                    If lstReturn IsNot Nothing AndAlso lstReturn.Count > 0 Then lstErrs.AddRange(lstReturn)
                End If
            End If
            ' When the comparisons run, every row in the table is matched by a string in lstErrs,
            ' so checking the list is enough to decide whether the table has content. An error
            ' string added by a comparer's Catch also lands here.
            If lstErrs IsNot Nothing AndAlso lstErrs.Count > 0 Then
                ' The table is handed over inside a DataSet together with this module and its
                ' report header, description, line limit and result type.
                Dim NonModalResults As New DataSet
                NonModalResults.Tables.Add(tblNonModalResults)
                WriteDoc.AddElement(Me, True, pReportResultType, NonModalResults, Me.ReportHeader, Me.ReportDesc, Me.ReportMaxDetailLines, Nothing, Nothing, Nothing, 100)
                blnReturn = False 'results in report, so interrupt function and give the user the chance to change the values
            End If
        Catch ex As Exception
            ' Catches anything thrown outside the comparers' own handlers, such as the report
            ' hand-off; the outcome is then False.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Fehler bei Vergleich/Prüfung.", ex, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
            Else
                TORTERIOMessaging.MessageAdd2("Error during comparision.", ex, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
            End If
            blnReturn = False
        Finally
            ' Disposing the side database releases the template in memory; the active document's
            ' database is left alone.
            If dbTemplate IsNot Nothing Then dbTemplate.Dispose()
        End Try
        Return blnReturn
    End Function
#End Region

#Region "Compare-Functions Private"
    ''' <summary>
    ''' Reports each text style of the current drawing that is missing from the template or differs
    ''' from the template style of the same name. Styles that exist only in the template are not
    ''' reported. On any exception it posts a message, adds one error line and returns what was
    ''' collected so far.
    ''' </summary>
    Private Function compareTextstyles(CurrentDB1 As Database, TemplateDB2 As Database, ByRef DestTable As System.Data.DataTable) As List(Of String)
        Dim lstReturn As New List(Of String)
        Dim TrAct1 As Transaction = Nothing
        Dim TrAct2 As Transaction = Nothing
        Try
            'start transaction:
            TrAct1 = CurrentDB1.TransactionManager.StartTransaction
            ' Both dictionaries must be built inside their own transaction, because the records
            ' they hold are only usable while that transaction is open.
            Dim dctStyles1 As Dictionary(Of String, TextStyleTableRecord) = compareTextstyles_getTextstyleTabRecs(CurrentDB1, TrAct1)
            'start transaction:
            TrAct2 = TemplateDB2.TransactionManager.StartTransaction
            ' Opened as a second transaction on a separate database, so both sets of records stay
            ' readable at the same time.
            Dim dctStyles2 As Dictionary(Of String, TextStyleTableRecord) = compareTextstyles_getTextstyleTabRecs(TemplateDB2, TrAct2)
            'compare textstyles
            For Each TabRec As TextStyleTableRecord In dctStyles1.Values
                ' Keys are uppercase names, so "Standard" in the drawing matches "STANDARD" in the
                ' template.
                If dctStyles2.ContainsKey(TabRec.Name.ToUpper) Then
                    Dim lstErrTextstyles As List(Of String) = _
                        compareTextstyles_compareTextstyle(TabRec, TrAct1, dctStyles2(TabRec.Name.ToUpper), TrAct2, DestTable)
                    If lstErrTextstyles IsNot Nothing AndAlso lstErrTextstyles.Count > 0 Then
                        lstReturn.AddRange(lstErrTextstyles)
                    End If
                Else
                    ' Missing in the template gives a fixed message instead of a list of property
                    ' differences.
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        lstReturn.Add("AktuelleDWG-Textstil:" + TabRec.Name + ":existiert nicht in Vorlage")
                        DestTable.Rows.Add("AktuelleDWG", "TextStil", TabRec.Name, "existiert nicht in Vorlage")
                    Else
                        lstReturn.Add("CurrentDWG-Textstyle:" + TabRec.Name + ":does not exist in template")
                        DestTable.Rows.Add("CurrentDWG", "TextStyle", TabRec.Name, "does not exist in template")
                    End If
                End If
            Next
        Catch ex As Exception
            ' The added error line makes lstErrs non-empty in executeFunction, so a failed
            ' comparison still triggers a report even though the table may hold no row for it.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Fehler beim Vergleich von Textstile, Funktion abgebrochen.", ex, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                lstReturn.Add("Fehler beim Vergleich von Textstile, Funktion abgebrochen.")
            Else
                TORTERIOMessaging.MessageAdd2("Error comparing textstyles, function cancelled.", ex, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                lstReturn.Add("Error comparing textstyles, function cancelled.")
            End If
        Finally
            ' Neither transaction is committed; disposing ends them without changes, since only
            ' reads were done. No record from the dictionaries may be used after this.
            If TrAct1 IsNot Nothing Then TrAct1.Dispose() : TrAct1 = Nothing
            If TrAct2 IsNot Nothing Then TrAct2.Dispose() : TrAct2 = Nothing
        End Try
        Return lstReturn
    End Function
    ''' <summary>
    ''' Collects the text style records of one database, keyed by uppercase name, skipping erased
    ''' ids, proxies and names in pTextstylesToIgnore.
    ''' </summary>
    Private Function compareTextstyles_getTextstyleTabRecs(ByVal DB As Database, ByVal TrAct As Transaction) As Dictionary(Of String, TextStyleTableRecord)
        Dim dctReturn As New Dictionary(Of String, TextStyleTableRecord)
        ' Wrapping the list in semicolons lets every entry, including the first and last, be found
        ' as ";NAME;". For example, "A;B" becomes ";A;B;", which contains ";A;" but not ";AB;".
        Dim TextstylesIgnoredToUpper As String = ";" + pTextstylesToIgnore.ToUpper.Replace(",", ",").Trim + ";"
        Dim AcTb As TextStyleTable = TrAct.GetObject(DB.TextStyleTableId, OpenMode.ForRead)
        For Each TabRecId As ObjectId In AcTb
            ' Only valid, non-erased ids are opened; anything else is skipped without a finding.
            If TabRecId.IsValid AndAlso Not TabRecId.IsErased Then
                Dim AcTR As TextStyleTableRecord = TrAct.GetObject(TabRecId, OpenMode.ForRead)
                ' Proxy records cannot be compared property by property, so they are left out of
                ' both sides.
                If AcTR.IsAProxy Then Continue For
                If TextstylesIgnoredToUpper.Contains(";" + AcTR.Name.ToUpper + ";") Then Continue For 'exclude this textstyle
                ' Dictionary.Add throws on a duplicate uppercase key; the exception reaches the
                ' Catch of compareTextstyles.
                dctReturn.Add(AcTR.Name.ToUpper, AcTR)
            End If
        Next
        Return dctReturn
    End Function
    ''' <summary>
    ''' Builds a position-coded list: each of the eight checks appends either "," or
    ''' "DIFF_&lt;name&gt;,". With only the font differing, the result is ",,,DIFF_Font,,,,,". One
    ''' finding is reported only when at least one DIFF tag is present, and the commas are kept in
    ''' the reported text.
    ''' </summary>
    Private Function compareTextstyles_compareTextstyle(ByVal TextstyleTabRec1 As TextStyleTableRecord, ByVal Tract1 As Transaction, _
                                                      ByVal TextstyleTabRec2 As TextStyleTableRecord, ByVal Tract2 As Transaction,
                                                      ByRef DestTable As System.Data.DataTable) As List(Of String)
        Dim lstReturn As New List(Of String)
        Dim CheckError As String = ""

        ' Annotative is compared as an enum value through Equals.
        If TextstyleTabRec1.Annotative.Equals(TextstyleTabRec2.Annotative) Then CheckError += "," Else CheckError += "DIFF_Annotative,"
        If TextstyleTabRec1.BigFontFileName = TextstyleTabRec2.BigFontFileName Then CheckError += "," Else CheckError += "DIFF_BigFont,"
        If TextstyleTabRec1.FileName = TextstyleTabRec2.FileName Then CheckError += "," Else CheckError += "DIFF_Filename,"
        If TextstyleTabRec1.Font = TextstyleTabRec2.Font Then CheckError += "," Else CheckError += "DIFF_Font,"
        If TextstyleTabRec1.IsVertical = TextstyleTabRec2.IsVertical Then CheckError += "," Else CheckError += "DIFF_IsVertical,"
        ' Obliquing angle and text size are compared exactly, without GeomTolerance.
        If TextstyleTabRec1.ObliquingAngle = TextstyleTabRec2.ObliquingAngle Then CheckError += "," Else CheckError += "DIFF_ObliquingAngle,"
        If TextstyleTabRec1.PaperOrientation.Equals(TextstyleTabRec2.PaperOrientation) Then CheckError += "," Else CheckError += "DIFF_PaperOrientation,"
        If TextstyleTabRec1.TextSize = TextstyleTabRec2.TextSize Then CheckError += "," Else CheckError += "DIFF_TextSize,"

        ' Removing the commas leaves an empty string when every slot passed, so no finding is
        ' recorded.
        If CheckError.Replace(",", "").Trim.Length > 0 Then
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                lstReturn.Add("AktuelleDWG-Textstil:" + TextstyleTabRec1.Name + ":" + CheckError)
                DestTable.Rows.Add("AktuelleDWG", "Textstil", TextstyleTabRec1.Name, CheckError)
            Else
                lstReturn.Add("CurrentDWG-Textstyle:" + TextstyleTabRec1.Name + ":" + CheckError)
                DestTable.Rows.Add("CurrentDWG", "TextStyle", TextstyleTabRec1.Name, CheckError)
            End If
        End If
        Return lstReturn
    End Function

    ''' <summary>
    ''' Same flow as compareTextstyles, but for linetype records. Findings cover linetypes missing
    ''' from the template and linetypes whose dash definitions differ. Template-only linetypes are
    ''' not reported.
    ''' </summary>
    Private Function compareLinetypes(CurrentDB1 As Database, TemplateDB2 As Database, ByRef DestTable As System.Data.DataTable) As List(Of String)
        Dim lstReturn As New List(Of String)
        Dim TrAct1 As Transaction = Nothing
        Dim TrAct2 As Transaction = Nothing
        Try
            'start transaction:
            TrAct1 = CurrentDB1.TransactionManager.StartTransaction
            Dim dctLinetypes1 As Dictionary(Of String, LinetypeTableRecord) = compareLinetypes_getLinetypes(CurrentDB1, TrAct1)
            'start transaction:
            TrAct2 = TemplateDB2.TransactionManager.StartTransaction
            Dim dctLinetypes2 As Dictionary(Of String, LinetypeTableRecord) = compareLinetypes_getLinetypes(TemplateDB2, TrAct2)
            'compare linetypes
            For Each TabRec As LinetypeTableRecord In dctLinetypes1.Values
                ' The lookup is case-insensitive through the uppercase key.
                If dctLinetypes2.ContainsKey(TabRec.Name.ToUpper) Then
                    Dim lstErrLinetypes As List(Of String) = _
                        compareLinetypes_compareLinetype(TabRec, dctLinetypes2(TabRec.Name.ToUpper), DestTable)
                    If lstErrLinetypes IsNot Nothing AndAlso lstErrLinetypes.Count > 0 Then
                        lstReturn.AddRange(lstErrLinetypes)
                    End If
                Else
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        lstReturn.Add("AktuelleDWG-Linientyp:" + TabRec.Name + ":existiert nicht in Vorlage")
                        DestTable.Rows.Add("AktuelleDWG", "Linientyp", TabRec.Name, "existiert nicht in Vorlage")
                    Else
                        lstReturn.Add("CurrentDWG-Linetype:" + TabRec.Name + ":does not exist in template")
                        DestTable.Rows.Add("CurrentDWG", "Linetype", TabRec.Name, "does not exist in template")
                    End If
                End If
            Next
        Catch ex As Exception
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Fehler beim Vergleich von Linientyp, Funktion abgebrochen.", ex, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                lstReturn.Add("Fehler beim Vergleich von Linientyp, Funktion abgebrochen.")
            Else
                TORTERIOMessaging.MessageAdd2("Error comparing linetypes, function cancelled.", ex, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                lstReturn.Add("Error comparing linetypes, function cancelled.")
            End If
        Finally
            If TrAct1 IsNot Nothing Then TrAct1.Dispose() : TrAct1 = Nothing
            If TrAct2 IsNot Nothing Then TrAct2.Dispose() : TrAct2 = Nothing
        End Try
        Return lstReturn
    End Function
    ''' <summary>
    ''' Collects the linetype records of one database, keyed by uppercase name, skipping erased ids,
    ''' proxies and names in pLinetypesToIgnore. The ByRef parameters are only read here.
    ''' </summary>
    Private Function compareLinetypes_getLinetypes(ByRef DB As Database, ByRef TrAct As Transaction) As Dictionary(Of String, LinetypeTableRecord)
        Dim dctReturn As New Dictionary(Of String, LinetypeTableRecord)
        ' Same ";NAME;" wrapping as for text styles, so each ignored name must match a whole
        ' entry.
        Dim LinetypesIgnoredToUpper As String = ";" + pLinetypesToIgnore.ToUpper.Replace(",", ",").Trim + ";"
        Dim AcTb As LinetypeTable = TrAct.GetObject(DB.LinetypeTableId, OpenMode.ForRead)
        For Each TabRecId As ObjectId In AcTb
            If TabRecId.IsValid AndAlso Not TabRecId.IsErased Then
                Dim AcTR As LinetypeTableRecord = TrAct.GetObject(TabRecId, OpenMode.ForRead)
                If AcTR.IsAProxy Then Continue For
                If LinetypesIgnoredToUpper.Contains(";" + AcTR.Name.ToUpper + ";") Then Continue For 'exclude this linetype
                ' A duplicate uppercase key throws here and is handled by the Catch in
                ' compareLinetypes.
                dctReturn.Add(AcTR.Name.ToUpper, AcTR)
            End If
        Next
        Return dctReturn
    End Function
    ''' <summary>
    ''' Compares two linetypes by dash count and then dash by dash, and reports at most one
    ''' dash-level difference. After the commas are trimmed, the finding is "DIFF_NumDashes" or, for
    ''' equal counts, one tag such as "DIFF_Dashlength".
    ''' </summary>
    Private Function compareLinetypes_compareLinetype(ByVal TabRec1 As LinetypeTableRecord, _
                                                      ByVal TabRec2 As LinetypeTableRecord,
                                                      ByRef DestTable As System.Data.DataTable) As List(Of String)
        Dim lstReturn As New List(Of String)
        Dim CheckError As String = ""

        ' The count slot is filled first so that the per-dash loop only runs when indexes up to
        ' NumDashes - 1 exist on both sides.
        If TabRec1.NumDashes = TabRec2.NumDashes Then CheckError += "," Else CheckError += "DIFF_NumDashes,"

        If TabRec1.NumDashes = TabRec2.NumDashes Then
            Dim Diff As String = "," 'Keep first comma here
            'and check if values are different:
            For idx As Integer = 0 To TabRec1.NumDashes - 1
                If Not TabRec1.DashLengthAt(idx) = TabRec2.DashLengthAt(idx) Then
                    Diff = "DIFF_Dashlength,"
                ElseIf Not TabRec1.ShapeNumberAt(idx) = TabRec2.ShapeNumberAt(idx) Then
                    Diff = "DIFF_ShapeNumber,"
                ElseIf TabRec1.ShapeOffsetAt(idx) <> TabRec2.ShapeOffsetAt(idx) Then
                    Diff = "DIFF_ShapeOffset,"
                ElseIf Not TabRec1.ShapeRotationAt(idx) = TabRec2.ShapeRotationAt(idx) Then
                    Diff = "DIFF_ShapeRotation,"
                ElseIf Not TabRec1.ShapeScaleAt(idx) = TabRec2.ShapeScaleAt(idx) Then
                    Diff = "DIFF_ShapeScale,"
                ElseIf Not TabRec1.TextAt(idx) = TabRec2.TextAt(idx) Then
                    Diff = "DIFF_Text,"
                End If
                ' Stops at the first dash that differs, so later dashes are not examined and only
                ' one tag is recorded.
                If Diff.Replace(",", "").Length > 0 Then Exit For
            Next
            CheckError += Diff
        End If

        If CheckError.Replace(",", "").Trim.Length > 0 Then
            ' Trims the outer commas: ",DIFF_Dashlength," becomes "DIFF_Dashlength". This is
            ' unlike the text style and layer findings, which keep all their commas.
            If CheckError.StartsWith(",") Then CheckError = Mid(CheckError, 2)
            If CheckError.EndsWith(",") Then CheckError = Left(CheckError, CheckError.Length - 1)
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                lstReturn.Add("AktuelleDWG-Linientyp:" + TabRec1.Name + ":" + CheckError)
                DestTable.Rows.Add("AktuelleDWG", "Linientyp", TabRec1.Name, CheckError)
            Else
                lstReturn.Add("CurrentDWG-Linetype:" + TabRec1.Name + ":" + CheckError)
                DestTable.Rows.Add("CurrentDWG", "Linetype", TabRec1.Name, CheckError)
            End If
        End If
        Return lstReturn
    End Function

    ''' <summary>
    ''' Compares layers of the current drawing against the template layers of the same name. It uses
    ''' the same two-transaction layout, missing-layer message and error handling as the other
    ''' comparisons.
    ''' </summary>
    Private Function compareLayerDefs(CurrentDB1 As Database, TemplateDB2 As Database, ByRef DestTable As System.Data.DataTable) As List(Of String)
        Dim lstReturn As New List(Of String)
        Dim TrAct1 As Transaction = Nothing
        Dim TrAct2 As Transaction = Nothing
        Try
            'start transaction:
            TrAct1 = CurrentDB1.TransactionManager.StartTransaction
            Dim dctLayers1 As Dictionary(Of String, LayerTableRecord) = compareLayerDefs_getLayTabRecs(CurrentDB1, TrAct1)
            'start transaction:
            TrAct2 = TemplateDB2.TransactionManager.StartTransaction
            Dim dctLayers2 As Dictionary(Of String, LayerTableRecord) = compareLayerDefs_getLayTabRecs(TemplateDB2, TrAct2)
            'compare layers
            For Each TabRec As LayerTableRecord In dctLayers1.Values
                If dctLayers2.ContainsKey(TabRec.Name.ToUpper) Then
                    Dim lstErrLayers As List(Of String) = _
                        compareLayerDefs_compareLayer(TabRec, TrAct1, dctLayers2(TabRec.Name.ToUpper), TrAct2, DestTable)
                    If lstErrLayers IsNot Nothing AndAlso lstErrLayers.Count > 0 Then
                        lstReturn.AddRange(lstErrLayers)
                    End If
                Else
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        lstReturn.Add("AktuelleDWG-LayerDef:" + TabRec.Name + ":existiert nicht in Vorlage")
                        DestTable.Rows.Add("AktuelleDWG", "LayerDef", TabRec.Name, "existiert nicht in Vorlage")
                    Else
                        lstReturn.Add("CurrentDWG-LayerDef:" + TabRec.Name + ":does not exist in template")
                        DestTable.Rows.Add("CurrentDWG", "LayerDef", TabRec.Name, "does not exist in template")
                    End If
                End If
            Next
        Catch ex As Exception
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Fehler beim Vergleich von Layerdefinitionen, Funktion abgebrochen.", ex, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                lstReturn.Add("Fehler beim Vergleich von Layerdefinitionen, Funktion abgebrochen.")
            Else
                TORTERIOMessaging.MessageAdd2("Error comparing layer-definitions, function cancelled.", ex, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                lstReturn.Add("Error comparing layer-definitions, function cancelled.")
            End If
        Finally
            If TrAct1 IsNot Nothing Then TrAct1.Dispose() : TrAct1 = Nothing
            If TrAct2 IsNot Nothing Then TrAct2.Dispose() : TrAct2 = Nothing
        End Try
        Return lstReturn
    End Function
    ''' <summary>
    ''' Collects layer records keyed by uppercase name. Proxies and names in pLayersToIgnore (by
    ''' default AME_FRZ, DEFPOINTS and SHADE) are left out of both drawings.
    ''' </summary>
    Private Function compareLayerDefs_getLayTabRecs(ByVal DB As Database, ByVal TrAct As Transaction) As Dictionary(Of String, LayerTableRecord)
        Dim dctReturn As New Dictionary(Of String, LayerTableRecord)
        ' Wrapped in semicolons so that each ignored layer is matched as a whole entry:
        ' ";AME_FRZ;DEFPOINTS;SHADE;" excludes "DEFPOINTS" but not "DEFPOINTS2".
        Dim LayerIgnoredToUpper As String = ";" + pLayersToIgnore.ToUpper.Replace(",", ",").Trim + ";"
        Dim AcTb As LayerTable = TrAct.GetObject(DB.LayerTableId, OpenMode.ForRead)
        For Each TabRecId As ObjectId In AcTb
            If TabRecId.IsValid AndAlso Not TabRecId.IsErased Then
                Dim AcTR As LayerTableRecord = TrAct.GetObject(TabRecId, OpenMode.ForRead)
                If AcTR.IsAProxy Then Continue For
                If LayerIgnoredToUpper.Contains(";" + AcTR.Name.ToUpper + ";") Then Continue For 'exclude this layer
                ' A duplicate uppercase key throws here and is handled by the Catch in
                ' compareLayerDefs.
                dctReturn.Add(AcTR.Name.ToUpper, AcTR)
            End If
        Next
        Return dctReturn
    End Function
    ''' <summary>
    ''' Checks the layer properties enabled by the pLayerCompare_* switches and builds a comma-coded
    ''' string like the text style comparer. One finding is recorded only when a DIFF tag is
    ''' present.
    ''' </summary>
    Private Function compareLayerDefs_compareLayer(ByVal LayTabRec1 As LayerTableRecord, ByVal Tract1 As Transaction, _
                                                    ByVal LayTabRec2 As LayerTableRecord, ByVal Tract2 As Transaction,
                                                    ByRef DestTable As System.Data.DataTable) As List(Of String)
        Dim lstReturn As New List(Of String)
        Dim CheckError As String = ""

        ' Each line is a single-line If nested in another; the enabling switch guards the property
        ' check on the same line.
        If pLayerCompare_On Then If LayTabRec1.IsOff.Equals(LayTabRec2.IsOff) Then CheckError += "," Else CheckError += "DIFF_OnOff,"
        If pLayerCompare_Freeze Then If LayTabRec1.IsFrozen.Equals(LayTabRec2.IsFrozen) Then CheckError += "," Else CheckError += "DIFF_Freeze,"
        ' Colors are compared with the Color type's = operator.
        If pLayerCompare_Color Then If LayTabRec1.Color = LayTabRec2.Color Then CheckError += "," Else CheckError += "DIFF_Color,"
        If pLayerCompare_Linetype Then
            ' Linetype ids belong to different databases, so each id is resolved to a name through
            ' its own database's transaction, and the names are compared instead.
            Dim strLineType1 As String = CType(Tract1.GetObject(LayTabRec1.LinetypeObjectId, OpenMode.ForRead), LinetypeTableRecord).Name
            Dim strLineType2 As String = CType(Tract2.GetObject(LayTabRec2.LinetypeObjectId, OpenMode.ForRead), LinetypeTableRecord).Name
            If strLineType1 = strLineType2 Then CheckError += "," Else CheckError += "DIFF_Linetype,"
        End If
        If pLayerCompare_Lineweight Then If LayTabRec1.LineWeight.Equals(LayTabRec2.LineWeight) Then CheckError += "," Else CheckError += "DIFF_Lineweight,"
        If pLayerCompare_Transparency Then If LayTabRec1.Transparency = LayTabRec2.Transparency Then CheckError += "," Else CheckError += "DIFF_Transparency,"
        ' IsPlottable is compared under the NoPlot switch, so a plottable layer against a no-plot
        ' layer gives DIFF_NoPlot.
        If pLayerCompare_NoPlot Then If LayTabRec1.IsPlottable.Equals(LayTabRec2.IsPlottable) Then CheckError += "," Else CheckError += "DIFF_NoPlot,"
        If pLayerCompare_Lock Then If LayTabRec1.IsLocked.Equals(LayTabRec2.IsLocked) Then CheckError += "," Else CheckError += "DIFF_Locked,"

        ' With every enabled slot equal, only commas remain and no finding is added.
        If CheckError.Replace(",", "").Trim.Length > 0 Then
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                lstReturn.Add("AktuelleDWG-LayerDef:" + LayTabRec1.Name + ":" + CheckError)
                DestTable.Rows.Add("AktuelleDWG", "LayerDef", LayTabRec1.Name, CheckError)
            Else
                lstReturn.Add("CurrentDWG-LayerDef:" + LayTabRec1.Name + ":" + CheckError)
                DestTable.Rows.Add("CurrentDWG", "LayerDef", LayTabRec1.Name, CheckError)
            End If
        End If
        Return lstReturn
    End Function

    ''' <summary>
    ''' Compares block definitions with the same name in both drawings entity by entity. It reports
    ''' definitions missing from the template and, for matched names, entities that have no equal
    ''' counterpart on the other side. An exception in any block stops the whole block comparison,
    ''' with one error line added.
    ''' </summary>
    Private Function compareBlockDefs(CurrentDB1 As Database, TemplateDB2 As Database, ByRef DestTable As System.Data.DataTable) As List(Of String)
        Dim lstReturn As New List(Of String)
        Dim TrAct1 As Transaction = Nothing
        Dim TrAct2 As Transaction = Nothing
        Try
            'start transaction:
            TrAct1 = CurrentDB1.TransactionManager.StartTransaction
            Dim dctBlocks1 As Dictionary(Of String, BlockTableRecord) = compareBlockDefs_getBlTabRecs(CurrentDB1, TrAct1)
            'start transaction:
            TrAct2 = TemplateDB2.TransactionManager.StartTransaction
            Dim dctBlocks2 As Dictionary(Of String, BlockTableRecord) = compareBlockDefs_getBlTabRecs(TemplateDB2, TrAct2)
            'compare blocks
            For Each TabRec As BlockTableRecord In dctBlocks1.Values
                If dctBlocks2.ContainsKey(TabRec.Name.ToUpper) Then
                    Dim lstErrBlocks As List(Of String) = _
                        compareBlockDefs_compare(TabRec, TrAct1, dctBlocks2(TabRec.Name.ToUpper), TrAct2, DestTable)
                    If lstErrBlocks IsNot Nothing AndAlso lstErrBlocks.Count > 0 Then
                        lstReturn.AddRange(lstErrBlocks)
                    End If
                Else
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        lstReturn.Add("AktuelleDWG-BlockDef:" + TabRec.Name + ":existiert nicht in Vorlage")
                        DestTable.Rows.Add("AktuelleDWG", "BlockDef", TabRec.Name, "existiert nicht in Vorlage")
                    Else
                        lstReturn.Add("CurrentDWG-BlockDef:" + TabRec.Name + ":does not exist in template")
                        DestTable.Rows.Add("CurrentDWG", "BlockDef", TabRec.Name, "does not exist in template")
                    End If
                End If
            Next
        Catch ex As Exception
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Fehler beim Vergleich von Blockdefintionen, Funktion abgebrochen.", ex, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                lstReturn.Add("Fehler beim Vergleich von Blockdefintionen, Funktion abgebrochen.")
            Else
                TORTERIOMessaging.MessageAdd2("Error comparing block-defintions, function cancelled.", ex, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                lstReturn.Add("Error comparing block-defintions, function cancelled.")
            End If
        Finally
            If TrAct1 IsNot Nothing Then TrAct1.Dispose() : TrAct1 = Nothing
            If TrAct2 IsNot Nothing Then TrAct2.Dispose() : TrAct2 = Nothing
        End Try
        Return lstReturn
    End Function
    ''' <summary>
    ''' Collects block definitions keyed by uppercase name, leaving out anonymous blocks, proxies,
    ''' external and overlay references, and layout blocks such as model and paper space. There is
    ''' no ignore list for blocks.
    ''' </summary>
    Private Function compareBlockDefs_getBlTabRecs(ByVal DB As Database, ByVal TrAct As Transaction) As Dictionary(Of String, BlockTableRecord)
        Dim dctReturn As New Dictionary(Of String, BlockTableRecord)
        Dim AcTb As BlockTable = TrAct.GetObject(DB.BlockTableId, OpenMode.ForRead)
        For Each TabRecId As ObjectId In AcTb
            If TabRecId.IsValid AndAlso Not TabRecId.IsErased Then
                Dim AcTR As BlockTableRecord = TrAct.GetObject(TabRecId, OpenMode.ForRead)
                If AcTR.IsAnonymous OrElse AcTR.IsAProxy OrElse AcTR.IsFromExternalReference OrElse AcTR.IsFromOverlayReference OrElse AcTR.IsLayout Then Continue For 'exclude these special definitions
                dctReturn.Add(AcTR.Name.ToUpper, AcTR)
            End If
        Next
        Return dctReturn
    End Function
    ''' <summary>
    ''' Matches entities one to one between two block definitions and reports those left over on
    ''' either side. Two entities match when compareBlockDefs_compareEnts says they are identical; a
    ''' matched pair is removed so neither can match a second time. Leftovers from the drawing are
    ''' labelled CurrentDWG, and those from the template are labelled TemplateDWG.
    ''' </summary>
    Private Function compareBlockDefs_compare(ByVal BlockDef1 As BlockTableRecord, ByVal TrAct1 As Transaction, _
                                                   ByVal BlockDef2 As BlockTableRecord, ByVal TrAct2 As Transaction,
                                                   ByRef DestTable As System.Data.DataTable) As List(Of String)
        Dim lstReturn As New List(Of String)
        ' Copies the members into collections so that matched entities can be removed without
        ' touching the block records themselves.
        Dim ColEnts1 As New DBObjectCollection 'linear list of entities here:
        'load collection from block 1:
        For Each MemberID As ObjectId In BlockDef1
            If Not MemberID.IsValid Then Continue For
            If MemberID.IsErased Then Continue For
            ' Members are opened read-only through the transaction of their own database, so they
            ' stay valid until compareBlockDefs disposes it.
            ColEnts1.Add(TrAct1.GetObject(MemberID, OpenMode.ForRead))
        Next
        Dim ColEnts2 As New DBObjectCollection 'linear list of entities here:
        'load collection from block 2:
        For Each MemberID As ObjectId In BlockDef2
            If Not MemberID.IsValid Then Continue For
            If MemberID.IsErased Then Continue For
            ColEnts2.Add(TrAct2.GetObject(MemberID, OpenMode.ForRead))
        Next
        'compare Entities:
        For idxCol1 As Integer = ColEnts1.Count - 1 To 0 Step -1
            Dim Ent1 As Entity = ColEnts1(idxCol1)
            For idxCol2 As Integer = ColEnts2.Count - 1 To 0 Step -1
                Dim Ent2 As Entity = ColEnts2(idxCol2)
                If compareBlockDefs_compareEnts(Ent1, Ent2) Then
                    'Block defs are identical, remove entity from both collections:
                    ColEnts1.RemoveAt(idxCol1)
                    ColEnts2.RemoveAt(idxCol2)
                    Exit For
                End If
            Next
        Next
        ' A second pass from the template side gives each remaining template entity another chance
        ' to pair with a remaining drawing entity.
        For idxCol2 As Integer = ColEnts2.Count - 1 To 0 Step -1
            Dim Ent2 As Entity = ColEnts2(idxCol2)
            For idxCol1 As Integer = ColEnts1.Count - 1 To 0 Step -1
                Dim Ent1 As Entity = ColEnts1(idxCol1)
                If compareBlockDefs_compareEnts(Ent1, Ent2) Then
                    'Block defs are identical, remove entity from both collections:
                    ColEnts1.RemoveAt(idxCol1)
                    ColEnts2.RemoveAt(idxCol2)
                    Exit For
                End If
            Next
        Next
        ' Anything still in ColEnts1 has no equal in the template block; it is reported by type
        ' and layer name only.
        For Each EntObj As Object In ColEnts1
            Dim Ent As Entity = EntObj
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                lstReturn.Add("AktuelleDWG-BlockDef:" + BlockDef1.Name + ":" + Ent.GetType.Name + ",Layer:" + Ent.Layer)
                DestTable.Rows.Add("AktuelleDWG", "BlockDef", BlockDef1.Name, "Objekt nicht in VorlageDWG BlockDef: " + Ent.GetType.Name + ",Layer:" + Ent.Layer)
            Else
                lstReturn.Add("CurrentDWG-BlockDef:" + BlockDef1.Name + ":" + Ent.GetType.Name + ",Layer:" + Ent.Layer)
                DestTable.Rows.Add("CurrentDWG", "BlockDef", BlockDef1.Name, "Object not in TemplateDWG BlockDef: " + Ent.GetType.Name + ",Layer:" + Ent.Layer)
            End If
        Next
        ' Template leftovers are reported under the drawing's block name, which matches the
        ' template name apart from case.
        For Each EntObj As Object In ColEnts2
            Dim Ent As Entity = EntObj
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                lstReturn.Add("VorlageDWG-BlockDef:" + BlockDef1.Name + ":" + Ent.GetType.Name + ",Layer:" + Ent.Layer)
                DestTable.Rows.Add("VorlageDWG", "BlockDef", BlockDef1.Name, "Objekt nicht in AktuelleDWG BlockDef: " + Ent.GetType.Name + ",Layer:" + Ent.Layer)
            Else
                lstReturn.Add("TemplateDWG-BlockDef:" + BlockDef1.Name + ":" + Ent.GetType.Name + ",Layer:" + Ent.Layer)
                DestTable.Rows.Add("TemplateDWG", "BlockDef", BlockDef1.Name, "Object not in CurrentDWG BlockDef: " + Ent.GetType.Name + ",Layer:" + Ent.Layer)
            End If
        Next
        Return lstReturn
    End Function
    ''' <summary>
    ''' Returns True only when two entities count as the same. Layer, type, color, linetype
    ''' (ignoring case), linetype scale, lineweight, transparency and visibility must all match
    ''' first. Then a type-specific check runs, chosen by the first matching branch, so a DBText
    ''' never reaches the Curve branch. Only point distances use GeomTolerance; every other value is
    ''' compared exactly.
    ''' </summary>
    Private Function compareBlockDefs_compareEnts(ByVal Ent1 As Entity, ByVal Ent2 As Entity) As Boolean
        'Check identity of Entities: if entity is identical, return true here:
        Dim blnReturn As Boolean = False

        'simple checks first:
        If Ent1.Layer = Ent2.Layer AndAlso _
            Ent1.GetType.Equals(Ent2.GetType) AndAlso _
            Ent1.Color = Ent2.Color AndAlso _
            Ent1.Linetype.ToUpper = Ent2.Linetype.ToUpper AndAlso _
            Ent1.LinetypeScale = Ent2.LinetypeScale AndAlso _
            Ent1.LineWeight.Equals(Ent2.LineWeight) AndAlso _
            Ent1.Transparency = Ent2.Transparency AndAlso _
            Ent1.Visible = Ent2.Visible Then
            'more detailled checks:
            If TypeOf Ent1 Is BlockReference Then
                ' The cast of Ent2 works because GetType.Equals above already ensured both
                ' entities have the same runtime type.
                Dim B1 As BlockReference = Ent1
                Dim B2 As BlockReference = Ent2
                Dim FinalCheck As Boolean = True
                If FinalCheck Then FinalCheck = B1.Name = B2.Name
                ' Example: with GeomTolerance 0.01, positions (0,0,0) and (0.005,0,0) are 0.005
                ' apart and pass; with the default 0.0 they fail.
                If FinalCheck Then FinalCheck = B1.Position.DistanceTo(B2.Position) <= GeomTolerance
                If FinalCheck Then FinalCheck = B1.Normal.Equals(B2.Normal)
                ' Rotation is compared exactly, so a tiny floating-point difference in angle makes
                ' the entities differ.
                If FinalCheck Then FinalCheck = B1.Rotation = B2.Rotation
                If FinalCheck Then FinalCheck = B1.Annotative.Equals(B2.Annotative)
                If FinalCheck Then FinalCheck = B1.ScaleFactors = B2.ScaleFactors
                If FinalCheck Then blnReturn = True 'identic
            ElseIf TypeOf Ent1 Is AttributeDefinition Then
                Dim AD1 As AttributeDefinition = Ent1
                Dim AD2 As AttributeDefinition = Ent2
                Dim FinalCheck As Boolean = True
                If FinalCheck Then FinalCheck = AD1.Tag = AD2.Tag
                If FinalCheck Then
                    ' Positions come from getTextPositionPoint for both definitions and are then
                    ' compared with the same tolerance rule as block insert points.
                    Dim P1 As Point3d = getTextPositionPoint(AD1)
                    Dim P2 As Point3d = getTextPositionPoint(AD2)
                    FinalCheck = P1.DistanceTo(P2) <= GeomTolerance
                End If
                If FinalCheck Then FinalCheck = AD1.Normal.Equals(AD2.Normal)
                If FinalCheck Then FinalCheck = AD1.Rotation = AD2.Rotation
                If FinalCheck Then FinalCheck = AD1.Annotative.Equals(AD2.Annotative)
                If FinalCheck Then FinalCheck = AD1.Height = AD2.Height
                If FinalCheck Then FinalCheck = AD1.TextStyleName = AD2.TextStyleName
                If FinalCheck Then FinalCheck = AD1.HorizontalMode = AD2.HorizontalMode
                If FinalCheck Then FinalCheck = AD1.VerticalMode = AD2.VerticalMode
                If FinalCheck Then FinalCheck = AD1.Constant = AD2.Constant
                If FinalCheck Then FinalCheck = AD1.Invisible = AD2.Invisible
                If FinalCheck Then FinalCheck = AD1.LockPositionInBlock = AD2.LockPositionInBlock
                If FinalCheck Then FinalCheck = AD1.Oblique = AD2.Oblique
                If FinalCheck Then FinalCheck = AD1.Preset = AD2.Preset
                If FinalCheck Then FinalCheck = AD1.Prompt = AD2.Prompt
                If FinalCheck Then FinalCheck = AD1.TextString = AD2.TextString
                If FinalCheck Then blnReturn = True 'identic
            ElseIf TypeOf Ent1 Is DBPoint Then
                ' A point entity is decided by its position alone, once the common checks have
                ' passed.
                Dim DP1 As DBPoint = Ent1
                Dim DP2 As DBPoint = Ent2
                Dim FinalCheck As Boolean = True
                If FinalCheck Then FinalCheck = DP1.Position.DistanceTo(DP2.Position) <= GeomTolerance
                If FinalCheck Then blnReturn = True 'identic
            ElseIf TypeOf Ent1 Is DBText Then
                Dim DT1 As DBText = Ent1
                Dim DT2 As DBText = Ent2
                Dim FinalCheck As Boolean = True
                If FinalCheck Then
                    ' The position from getTextPositionPoint is compared within tolerance;
                    ' AlignmentPoint is compared separately further down with =.
                    Dim P1 As Point3d = getTextPositionPoint(DT1)
                    Dim P2 As Point3d = getTextPositionPoint(DT2)
                    FinalCheck = P1.DistanceTo(P2) <= GeomTolerance
                End If
                If FinalCheck Then FinalCheck = DT1.Normal.Equals(DT2.Normal)
                If FinalCheck Then FinalCheck = DT1.Rotation = DT2.Rotation
                If FinalCheck Then FinalCheck = DT1.Annotative.Equals(DT2.Annotative)
                If FinalCheck Then FinalCheck = DT1.Height = DT2.Height
                If FinalCheck Then FinalCheck = DT1.TextStyleName = DT2.TextStyleName
                If FinalCheck Then FinalCheck = DT1.AlignmentPoint = DT2.AlignmentPoint
                If FinalCheck Then FinalCheck = DT1.HorizontalMode = DT2.HorizontalMode
                If FinalCheck Then FinalCheck = DT1.VerticalMode = DT2.VerticalMode
                If FinalCheck Then FinalCheck = DT1.Oblique = DT2.Oblique
                If FinalCheck Then FinalCheck = DT1.TextString = DT2.TextString
                If FinalCheck Then blnReturn = True 'identic
            ElseIf TypeOf Ent1 Is MText Then
                Dim MT1 As MText = Ent1
                Dim MT2 As MText = Ent2
                Dim FinalCheck As Boolean = True
                ' Only the insertion location uses the tolerance; height, contents and extents
                ' must be exactly equal.
                If FinalCheck Then FinalCheck = MT1.Location.DistanceTo(MT2.Location) <= GeomTolerance
                If FinalCheck Then FinalCheck = MT1.Normal.Equals(MT2.Normal)
                If FinalCheck Then FinalCheck = MT1.Rotation = MT2.Rotation
                If FinalCheck Then FinalCheck = MT1.Annotative.Equals(MT2.Annotative)
                If FinalCheck Then FinalCheck = MT1.Height = MT2.Height
                If FinalCheck Then FinalCheck = MT1.TextStyleName = MT2.TextStyleName
                If FinalCheck Then FinalCheck = MT1.Contents = MT2.Contents
                ' Comparing the extents boxes also catches differences in wrapping width or line
                ' spacing that change the MText's footprint.
                If FinalCheck Then FinalCheck = MT1.GeometricExtents = MT2.GeometricExtents
                If FinalCheck Then FinalCheck = MT1.BackgroundFill = MT2.BackgroundFill
                If FinalCheck Then FinalCheck = MT1.BackgroundFillColor = MT2.BackgroundFillColor
                If FinalCheck Then FinalCheck = MT1.BackgroundTransparency = MT2.BackgroundTransparency
                If FinalCheck Then FinalCheck = MT1.Direction = MT2.Direction
                If FinalCheck Then blnReturn = True 'identic
            ElseIf TypeOf Ent1 Is Hatch Then
                Dim H1 As Hatch = Ent1
                Dim H2 As Hatch = Ent2
                Dim FinalCheck As Boolean = True
                ' Hatches are compared by pattern settings, loop count, area and extents, not by
                ' their boundary geometry.
                If FinalCheck Then FinalCheck = H1.PatternName = H2.PatternName
                If FinalCheck Then FinalCheck = H1.PatternAngle = H2.PatternAngle
                If FinalCheck Then FinalCheck = H1.PatternDouble = H2.PatternDouble
                If FinalCheck Then FinalCheck = H1.PatternScale = H2.PatternScale
                If FinalCheck Then FinalCheck = H1.Annotative = H2.Annotative
                If FinalCheck Then FinalCheck = H1.Associative = H2.Associative
                If FinalCheck Then FinalCheck = H1.HatchStyle = H2.HatchStyle
                If FinalCheck Then FinalCheck = H1.NumberOfLoops = H2.NumberOfLoops
                ' If reading Area throws, the exception is swallowed and FinalCheck keeps the
                ' value it had before.
                Try
                    If FinalCheck Then FinalCheck = H1.Area = H2.Area
                Catch : End Try
                If FinalCheck Then FinalCheck = H1.GeometricExtents = H2.GeometricExtents
                If FinalCheck Then blnReturn = True 'identic
            ElseIf TypeOf Ent1 Is Curve Then
                ' Any curve (line, arc, polyline, spline and so on) is compared by its end points
                ' within tolerance, then by exact end parameter, length and closed state.
                Dim C1 As Curve = Ent1
                Dim C2 As Curve = Ent2
                Dim FinalCheck As Boolean = True
                If FinalCheck Then FinalCheck = C1.StartPoint.DistanceTo(C2.StartPoint) <= GeomTolerance
                If FinalCheck Then FinalCheck = C1.EndPoint.DistanceTo(C2.EndPoint) <= GeomTolerance
                ' Example: two lines of the same length have equal EndParam and equal length at
                ' EndParam, but an arc and a line never reach this branch together because their
                ' types differ.
                If FinalCheck Then FinalCheck = C1.EndParam = C2.EndParam
                If FinalCheck Then FinalCheck = C1.GetDistanceAtParameter(C1.EndParam) = C2.GetDistanceAtParameter(C2.EndParam)
                If FinalCheck Then FinalCheck = C1.Closed = C2.Closed
                ' Area is read only for closed curves; if reading it throws, FinalCheck stays True
                ' and the remaining checks decide.
                If FinalCheck AndAlso C1.Closed Then
                    Try
                        FinalCheck = C1.Area = C2.Area
                    Catch : End Try
                End If
                If FinalCheck Then FinalCheck = C1.Material = C2.Material
                If FinalCheck Then FinalCheck = C1.GeometricExtents = C2.GeometricExtents
                If FinalCheck Then blnReturn = True 'identic
            Else
                ' Fallback for every other entity type: only the material and the extents box are
                ' compared. An exception while reading the extents reaches the Catch of
                ' compareBlockDefs.
                Dim FinalCheck As Boolean = True
                If FinalCheck Then FinalCheck = Ent1.Material = Ent2.Material
                If FinalCheck Then FinalCheck = Ent1.GeometricExtents = Ent2.GeometricExtents
                If FinalCheck Then blnReturn = True 'identic
            End If
        End If
        Return blnReturn
    End Function
#End Region

#Region "Public Properties - used as options for activating"
    ''' <summary>
    ''' Property-grid option for the block comparison; the attributes only control how the grid
    ''' shows it.
    ''' </summary>
    <Browsable(True)> _
  <DisplayName("Blockdefinitions")> _
  <Description("Compare block defintions / Vergleiche Blockdefinitionen")> _
  <Category("Function-Details")> _
  Public Property BlockDefCompare() As Boolean
        Get
            Return pBlockDefCompare
        End Get
        Set(ByVal NewVal As Boolean)
            pBlockDefCompare = NewVal
        End Set
    End Property
    ''' <summary>
    ''' Enables the layer comparison; which layer properties are checked depends on the
    ''' pLayerCompare_* fields.
    ''' </summary>
    <Browsable(True)> _
  <DisplayName("Layerdefinitions")> _
  <Description("Compare layer defintions / Vergleiche Layerdefinitionen")> _
  <Category("Function-Details")> _
  Public Property LayerDefCompare() As Boolean
        Get
            Return pLayerDefCompare
        End Get
        Set(ByVal NewVal As Boolean)
            pLayerDefCompare = NewVal
        End Set
    End Property
    ''' <summary>
    ''' Grid option for dimension styles. The setter below refuses True, so the field keeps its
    ''' previous value.
    ''' </summary>
    <Browsable(True)> _
  <DisplayName("Dimstyles")> _
  <Description("Compare Dimstyles (not supported yet) / Vergleiche Bemaßungsstile (noch nicht unterstützt)")> _
  <Category("Function-Details")> _
  Public Property DimStyleCompare() As Boolean
        Get
            Return pDimStyleCompare
        End Get
        Set(ByVal NewVal As Boolean)
            ' Setting True shows a message box and leaves pDimStyleCompare unchanged; only False
            ' is stored.
            If NewVal Then
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Vergleich Bemaßungsstile noch nicht unterstützt")
                Else
                    MsgBox("Comparing Dimstyles not supported yet")
                End If
            Else
                pDimStyleCompare = NewVal
            End If
        End Set
    End Property
    ''' <summary>
    ''' Enables the text style comparison in executeFunction.
    ''' </summary>
    <Browsable(True)> _
  <DisplayName("Textstyles")> _
  <Description("Compare Textstyles / Vergleich Textstile")> _
  <Category("Function-Details")> _
  Public Property TextStyleCompare() As Boolean
        Get
            Return pTextStyleCompare
        End Get
        Set(ByVal NewVal As Boolean)
            pTextStyleCompare = NewVal
        End Set
    End Property
    ''' <summary>
    ''' Enables the linetype comparison in executeFunction.
    ''' </summary>
    <Browsable(True)> _
  <DisplayName("Linetypes")> _
  <Description("Compare Linetypes / Vergleich Linentypdefinitionen")> _
  <Category("Function-Details")> _
  Public Property LinetypesCompare() As Boolean
        Get
            Return pLinetypesCompare
        End Get
        Set(ByVal NewVal As Boolean)
            pLinetypesCompare = NewVal
        End Set
    End Property

    ''' <summary>
    ''' Path of the reference drawing; the Editor attribute gives the grid a file picker for it. The
    ''' value is stored as typed and only checked when executeFunction runs.
    ''' </summary>
    <Browsable(True)> _
  <DisplayName("Template Filename")> _
  <Description("Name of the file which is the 'standard'" + vbCrLf + "Dateiname der Vergleichsdatei (die Prüfvorlage)")> _
  <Category("Function-Details")> _
  <Editor(GetType(CBoxToolsCAD.CBoxTypeConverters.FileSelectTypeEditor_DWG_OPEN), GetType(UITypeEditor))> _
  Public Property TemplateFullFileName() As String
        Get
            Return pTemplateFullFileName
        End Get
        Set(ByVal NewVal As String)
            pTemplateFullFileName = NewVal
        End Set
    End Property

    ''' <summary>
    ''' Tolerance used for point distances in the block entity checks.
    ''' </summary>
    <Browsable(True)> _
  <DisplayName("Tolerance")> _
  <Description("Tolerance for geometric comparisions / Toleranz für geometrische Vergleiche.")> _
  <Category("Function-Details")> _
  Public Property GeomTolerance() As Double
        Get
            Return pTolerance
        End Get
        Set(ByVal NewVal As Double)
            ' Zero and positive values are stored; a negative value shows a message box and keeps
            ' the old tolerance.
            If NewVal >= 0.0 Then
                pTolerance = NewVal
            Else
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Wert für 'Tolerance' muss >= 0.0 sein.")
                Else
                    MsgBox("Value 'Tolerance' has to be >= 0.0")
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Passed as the header to WriteDoc.AddElement; this class stores it without any check.
    ''' </summary>
    <Browsable(True)> _
   <DisplayName("Report-Header")> _
   <Description("Report Header for this type of check (if empty then function-name will be used)." + vbCrLf + "Bericht-Überschrift (wenn leer wird Funktions-Name verwendet).")> _
   <Category("Function-Details")> _
    Public Property ReportHeader() As String
        Get
            Return pReportHeader
        End Get
        Set(ByVal NewVal As String)
            pReportHeader = NewVal
        End Set
    End Property
    ''' <summary>
    ''' Passed as the description to WriteDoc.AddElement; this class stores it unchanged.
    ''' </summary>
    <Browsable(True)> _
   <DisplayName("Report-Description")> _
   <Description("Report decsription for this type of check (if empty then function-description will be used)." + vbCrLf + "Bericht-Überschrift (wenn leer wird Funktions-Beschreibung verwendet).")> _
   <Category("Function-Details")> _
    Public Property ReportDesc() As String
        Get
            Return pReportDesc
        End Get
        Set(ByVal NewVal As String)
            pReportDesc = NewVal
        End Set
    End Property
    ''' <summary>
    ''' Passed as the line limit to WriteDoc.AddElement. DefaultValue(0) only tells the grid which
    ''' value counts as the default; the field itself starts at 0.
    ''' </summary>
    <Browsable(True)> _
  <DisplayName("Max Number of Lines")> _
  <DefaultValue(0)> _
  <Description("Maximum number of detail-lines in report, value <= 0 means 'report all lines'." + vbCrLf + "Maximale Anzahl der auszugebenden Zeilen, Werte <= 0 steht für 'alle Zeilen ausgeben'.")> _
  <Category("Function-Details: Report")> _
  Public Overridable Property ReportMaxDetailLines() As Integer
        Get
            Return pReportMaxDetailLines
        End Get
        Set(ByVal NewVal As Integer)
            pReportMaxDetailLines = NewVal
        End Set
    End Property
    ''' <summary>
    ''' Result type passed with the report; the value is stored as chosen, starting from NA.
    ''' </summary>
    <Browsable(True)> _
   <DisplayName("Report-result-type")> _
   <Description("Type of result in Report / Art des Ergebnisses im Bericht")> _
   <Category("Function-Details")> _
    Public Property ReportResultType() As CheckResult.ReportResultType
        Get
            Return pReportResultType
        End Get
        Set(ByVal NewVal As CheckResult.ReportResultType)
            pReportResultType = NewVal
        End Set
    End Property
#End Region

End Class
