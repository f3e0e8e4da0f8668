' Two drawing-structure checks for AutoCAD run inside the CBox script framework and place their
' findings in the shared WriteDoc report buffer instead of writing a file themselves. The first
' check walks the block table and keeps dynamic, non-layout, non-external block definitions whose
' names do not match a user filter. It counts their insertions, including the anonymous variants
' that modified dynamic references point to. The second check builds, groups and tabulates an
' entity list through its base-class helpers, and supplies matchesToList, which accepts an entity
' only when its extents reach outside Z = 0 by more than a small tolerance. Each executeFunction
' checks the license first, locks the document, opens one transaction and releases both in
' Finally.
Option Explicit On
Option Strict Off

Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports CBox_BASE
Imports CBoxToolsCAD
Imports CBoxToolsCAD.CBoxMain
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOStringLib
''' <summary>
''' Marked serializable, so the filter and report settings kept in the private fields below travel
''' with the object when it is serialized.
''' </summary>
<Serializable()>
Public Class AcScriptObjects_DynamicBlockExistence : Inherits CBoxBase
    ''' <summary>
    ''' defining a function to be used/called from ACAD-scripts
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property AcScriptItemName() As String
        Get
            ' The language code is uppercased before the prefix test, so codes such as "de" or
            ' "de-AT" all select German; any other code falls through to English.
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Definitionen In DWG - Dynamische Blöcke"
            End If
            Return "Definitions in DWG - Dynamic blocks"
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                ' The group name from AcScriptItemGroupName heads the description, followed by a
                ' line break and the item text.
                Return AcScriptItemGroupName & ": " & vbNewLine & "Definitionen in DWG - Dynamische Blöcke"
            End If
            Return AcScriptItemGroupName & ": " & vbNewLine & "Definitions in DWG - Dynamic blocks"
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName() As String
        Get
            ' The group name comes from a per-language table in CBoxConstants indexed by the
            ' integer language code, the same lookup used again in the long description below.
            Return CBoxConstants.CBoxGroupName_DWGSTRUCTURE(CBoxBase.LanguageCodeAsInt)
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            ' Always enabled; nothing in this class switches the item off.
            Return True
        End Get
    End Property

    ''' <summary>
    ''' optionally defines an item-name as it is displayed in the treeview (if empty BaseClass returns AcScriptItemName)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY() As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                ' Same text as AcScriptItemName apart from the lower-case "in" in the German
                ' variant.
                Return "Definitionen in DWG - Dynamische Blöcke"
            End If
            Return "Definitions in DWG - Dynamic blocks"
        End Get
    End Property

    ''' <summary>
    ''' defining a function description which appears in the tooltip-description of the treeview-selection
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim strReturn As String = ""
        ' The last paragraph builds the name of the report function from the group-name table plus
        ' a fixed suffix, so it follows the same language as AcScriptItemGroupName.
        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
            strReturn = "Diese Funktion listet alle dynamischen Blöcke."
            strReturn &= vbNewLine & "Die Blocknamen werden ausgegeben, die Definitionen sowie die Anzahl der Einfügungen"
            strReturn &= vbNewLine
            strReturn &= vbNewLine & "Diese Funktion sammelt die Prüfergebnisse in einem Protokollbuffer (im Memory), um diese auszugeben, muss die Funktion '" & CBoxConstants.CBoxGroupName_DWGSTRUCTURE(CBoxBase.LanguageCodeAsInt) & " ==> Bericht erstellen/ausgeben (aus Protokollbuffer)' nachfolgend ausgeführt werden."
        Else
            strReturn = "This function lists all blocks which are dynamic."
            strReturn &= vbNewLine & "Each block-name will be reported, the block-definition as well as the number of insertions."
            strReturn &= vbNewLine
            strReturn &= vbNewLine & "This function stores the analyzation results in a protocoll buffer (in memory), to export them into a word-file you have to run function '" & CBoxConstants.CBoxGroupName_DWGSTRUCTURE(CBoxBase.LanguageCodeAsInt) & " ==> Report build/save (from protocoll buffer)' after this module here so you get the DOCX-file created."
        End If
        Return strReturn
    End Function

    ''' <summary>
    ''' the date of the functions introduction (to get possibility to hide functions from date to date (i.e. inhouse-tools)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property DateFunctionIntroduction As String
        Get
            Return "2019-08-13"
        End Get
    End Property

    ''' <summary>
    ''' the date of last major update of the function (to get marked as updated in treeview-selection)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2022-08-30"
        End Get
    End Property

    ''' <summary>
    ''' set TORTERIORegAppName, this name has to be unique, so preferably a combination of the company-name and the function/tool-name
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property TORTERIORegAppName As String = "CBox_Advanced"

    ''' <summary>
    ''' Same registration name and ID as the 3D check further down in this file.
    ''' </summary>
    Public Overrides ReadOnly Property TORTERIORegAppID As String = "5930"
#Region "FUNCTION_DETAILS"
    ''' <summary>
    ''' Returns True without any setup; the Path argument is not used.
    ''' </summary>
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim result As Boolean = False
        Try
            result = True
        Catch ex As Exception

        End Try
        Return result
    End Function

    ''' <summary>
    ''' the main function of the script-object
    ''' </summary>
    ''' <param name="AcadDoc"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function executeFunction(ByVal AcadDoc As Document) As Boolean
        ' Starts True and turns False only in the Catch or on the licensing path; a failed
        ' IsActivated check jumps straight to LicensingFAILED without touching the drawing.
        Dim result As Boolean = True
        'check if license is OK
        If Not IsActivated(System.Reflection.Assembly.GetExecutingAssembly) Then GoTo LicensingFAILED

        ' result is still True at this point, so this block always runs once the license check has
        ' passed.
        If result Then
            ' Both ';' and ',' separate entries, so 'A*;B*' and 'A*,B*' give the same list.
            ' The whole string is uppercased once, and each entry is trimmed.
            Dim arrBlockFilterAllowed() As String = pBlockFilterAllowed.Trim.ToUpper.Replace(";", ",").Split(","c).Select(Function(s) s.Trim).ToArray
            ' Declared outside the Try so that Finally can release whatever was acquired, even if
            ' an exception is thrown halfway through.
            Dim TrAct As Transaction = Nothing
            Dim ACADLock As DocumentLock = Nothing
            Try
                ' The document is locked before the transaction starts, and Finally disposes them
                ' in the reverse order.
                ACADLock = AcadDoc.LockDocument

                ' This transaction is never committed; disposing it in Finally ends it, and every
                ' object here is opened only for read.
                TrAct = AcadDoc.Database.TransactionManager.StartTransaction

                'get all dynamic block-definitions
                Dim dicDynamicBlocks As New Generic.Dictionary(Of String, Integer)
                ' The dictionary above maps each reported block name to its total insertion count.
                Dim BlkTab As BlockTable = TrAct.GetObject(AcadDoc.Database.BlockTableId, OpenMode.ForRead)

                '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
                'checking BLOCKS
                '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
                For Each BlkID As ObjectId In BlkTab
                    'only check, if elements are not erased
                    If BlkID.IsValid AndAlso Not BlkID.IsErased Then
                        Dim BlkTableRecord As BlockTableRecord = TrAct.GetObject(BlkID, OpenMode.ForRead)
                        'no layouts ...
                        If Not BlkTableRecord.IsAProxy AndAlso _
                        Not BlkTableRecord.IsAnonymous AndAlso _
                        Not BlkTableRecord.IsFromExternalReference AndAlso _
                        Not BlkTableRecord.IsFromOverlayReference Then
                            ' The outer test excludes proxy, anonymous and xref or overlay
                            ' definitions, and this one excludes layouts, so only named dynamic
                            ' definitions of this drawing reach the filter. Anonymous records are
                            ' not listed on their own, because they are counted under their
                            ' dynamic parent below.
                            If Not BlkTableRecord.IsLayout AndAlso BlkTableRecord.IsDynamicBlock Then
                                'check for blocknames that are ALLOWED
                                Dim strBlockName As String = BlkTableRecord.Name
                                ' The original-case name is kept for the report, while the
                                ' uppercased copy is compared with the uppercased filter entries,
                                ' which makes matching case-insensitive.
                                Dim strBlockNameToCheck As String = BlkTableRecord.Name.ToUpper
                                Dim boolMatchesBlockFilter As Boolean = False
                                ' An empty filter skips matching altogether, so every dynamic
                                ' definition is reported.
                                If Not String.IsNullOrEmpty(pBlockFilterAllowed) Then
                                    For Each strFilterName As String In arrBlockFilterAllowed
                                        ' An exact match is tried first, then VB's Like pattern
                                        ' (*, ?, # and [ ] classes). Example: the filter
                                        ' 'DOOR*;WIN?' gives the entries DOOR* and WIN?. Block
                                        ' Door_90 becomes DOOR_90, matches DOOR* and is left out,
                                        ' while WINDOW matches neither entry and is reported.
                                        If strBlockNameToCheck = strFilterName Then
                                            boolMatchesBlockFilter = True
                                        Else
                                            If strBlockNameToCheck Like strFilterName Then boolMatchesBlockFilter = True
                                        End If
                                        ' Stops at the first matching entry.
                                        If boolMatchesBlockFilter Then Exit For
                                    Next
                                End If
                                ' Names that match the filter count as allowed and are dropped;
                                ' only non-matching dynamic blocks are counted and reported.
                                If boolMatchesBlockFilter = False Then
                                    ' With directOnly set to False, the call also returns
                                    ' references nested inside other block definitions, not only
                                    ' those placed directly in a space.
                                    Dim idsTempGT As ObjectIdCollection = BlkTableRecord.GetBlockReferenceIds(False, False)
                                    Dim BlockReferenceCountGT As Integer = idsTempGT.Count

                                    'need to check in all occurences if these are dynamic
                                    Dim idsAnonyms As ObjectIdCollection = BlkTableRecord.GetAnonymousBlockIds
                                    ' A dynamic reference whose properties were changed points at
                                    ' an anonymous copy of the definition, so without this loop
                                    ' those insertions would be missed. Example: 3 plain
                                    ' insertions plus two anonymous variants with 4 and 1
                                    ' references give 3 + 4 + 1 = 8.
                                    For Each idTemp As ObjectId In idsAnonyms
                                        Dim BlkTableAnon As BlockTableRecord = TrAct.GetObject(idTemp, OpenMode.ForRead)
                                        ' Only direct references to each anonymous variant are
                                        ' counted here, and idsTempGT is reused as a scratch
                                        ' collection.
                                        idsTempGT = BlkTableAnon.GetBlockReferenceIds(True, False)
                                        BlockReferenceCountGT += idsTempGT.Count
                                    Next


                                    ' Dictionary.Add throws on a repeated key, but block table
                                    ' names are unique, so each definition yields exactly one
                                    ' entry.
                                    dicDynamicBlocks.Add(strBlockName, BlockReferenceCountGT)

                                End If
                            End If
                        End If
                    End If
                Next

                ' A DataSet holding a single table is the unit handed to WriteDoc.AddElement.
                Dim ReportAll As New DataSet
                ' The table name is left empty; only the DataSet is passed on.
                Dim reportdata As New DataTable("")
                ReportAll.Tables.Add(reportdata)

                'check each dictionary-entry -> create datatable -> fill report
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    ' Both columns are typed as String, so the counts are stored as text.
                    reportdata.Columns.Add("Blockname", GetType(String))
                    reportdata.Columns.Add("Anzahl", GetType(String))
                Else
                    reportdata.Columns.Add("Blockname", GetType(String))
                    reportdata.Columns.Add("Count", GetType(String))
                End If
                ' Passed to WriteDoc.AddElement as the has-content flag. The element is added even
                ' when no dynamic block was found, with an empty table and the flag set to False.
                ' The last argument of that call is a fixed 100, where the 3D check passes
                ' ReportScreenshotSizePercent.
                Dim boolHasContent As Boolean = dicDynamicBlocks.Count > 0

                ' Rows follow the dictionary's enumeration order, and the column names match those
                ' added above for the same language.
                For Each Eintrag As Generic.KeyValuePair(Of String, Integer) In dicDynamicBlocks
                    Dim curRow As DataRow = reportdata.NewRow
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        curRow("Blockname") = Eintrag.Key
                        curRow("Anzahl") = Eintrag.Value.ToString
                    Else
                        curRow("Blockname") = Eintrag.Key
                        curRow("Count") = Eintrag.Value.ToString
                    End If
                    reportdata.Rows.Add(curRow)
                Next

                'Add the dataset as a report-element to the buffer WRITEDOC
                WriteDoc.AddElement(Me,
                            boolHasContent,
                            pReportResultType,
                            ReportAll,
                            ReportHeader,
                            ReportDesc,
                            ReportMaxDetailLines,
                            Nothing, Nothing, Nothing, 100)

                ' The results are only buffered at this point, so the user is told to run the
                ' report function that writes the DOCX.
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOAcConn.AcSendMessage("Bitte 'Bericht erstellen/ausgeben' starten, um die Ausgabe in DOCX zu starten.", True, False, True)
                Else
                    TORTERIOAcConn.AcSendMessage("Please start 'Report build/save' to export the results into a DOCX-file.", True, False, True)
                End If

                'NO changes here
                result = True

            Catch ex As Exception
                ' Any failure while reading the block table or building the report is logged with
                ' the exception and turns the result False; Finally still releases the transaction
                ' and the lock.
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Evaluierung ungültiger Blocknamen.", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error evaluating invalid block-names.", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                End If
                result = False
            Finally
                '++++++++++++++++++++++++++++++++++
                'finalize / clean up
                If Not TrAct Is Nothing Then
                    ' Set to Nothing after disposing so the reference cannot be reused.
                    TrAct.Dispose() : TrAct = Nothing
                End If
                If Not ACADLock Is Nothing Then ACADLock.Dispose()
            End Try
        End If
        ' Normal return, which keeps execution from falling through into the licensing label.
        Return result

' Reached only through the GoTo after a failed IsActivated check; the message names the
' registration name and this assembly's name.
LicensingFAILED:
        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
            TORTERIOMessaging.MessageAdd2("Modul nicht aktiviert (" & TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
        Else
            TORTERIOMessaging.MessageAdd2("Module not activated (" & TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End If
        result = False
        Return result
    End Function

    ''' <summary>
    ''' FILTER-PARAMETER OF THIS FUNCTION
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private pBlockFilterAllowed As String = ""
    ''' <summary>
    ''' Shown in the property grid as the block-name filter even though the property is named
    ''' LayerFilterAllowed. The setter trims the value, and executeFunction splits it on ';' or ','.
    ''' Blocks matching any entry are left out of the report.
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Blockname-Filter")>
    <System.ComponentModel.Description("This defines which block-names are allowed (wildchar allowed, multiple names to be separated with ';'). " & vbNewLine & "Blocknamen, die zulässing sind (Wildchar zulässig, Mehrfachangaben mit Strichpunkt ';' getrennt).")>
    <System.ComponentModel.Category("Function-Details")>
    <System.ComponentModel.Editor(GetType(CBoxToolsCAD.CBoxTypeConverters.FTextEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property LayerFilterAllowed As String
        Get
            Return pBlockFilterAllowed
        End Get
        Set(value As String)
            pBlockFilterAllowed = value.Trim
        End Set
    End Property
    ''' <summary>
    ''' define a WRITEDOC-type report header
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private pReportHeader As String = ""
    ''' <summary>
    ''' Passed unchanged to WriteDoc.AddElement as the report header.
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Report-Header")>
    <System.ComponentModel.Description("Report Header for this type of check (if empty then function-name will be used)." & vbNewLine & "Bericht-Überschrift (wenn leer wird Funktions-Name verwendet).")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property ReportHeader As String
        Get
            Return pReportHeader
        End Get
        Set(value As String)
            pReportHeader = value
        End Set
    End Property
    ''' <summary>
    ''' define a WRITEDOC-type report description
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private pReportDesc As String = ""
    ''' <summary>
    ''' Passed unchanged to WriteDoc.AddElement as the report description.
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Report-Description")>
    <System.ComponentModel.Description("Report decsription for this type of check (if empty then function-description will be used)." & vbNewLine & "Bericht-Überschrift (wenn leer wird Funktions-Beschreibung verwendet).")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property ReportDesc As String
        Get
            Return pReportDesc
        End Get
        Set(value As String)
            pReportDesc = value
        End Set
    End Property
    ''' <summary>
    ''' define a WRITEDOC-type number of max report detail lines
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private pReportMaxDetailLines As Integer = 0
    ''' <summary>
    ''' Forwarded to WriteDoc.AddElement by both checks in this file.
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Max Number of Lines")>
    <System.ComponentModel.DefaultValue(0)>
    <System.ComponentModel.Description("Maximum number of detail-lines in report, value <= 0 means 'report all lines'." & vbNewLine & "Maximale Anzahl der auszugebenden Zeilen, Werte <= 0 steht für 'alle Zeilen ausgeben'.")>
    <System.ComponentModel.Category("Function-Details: Report")>
    Public Overridable Property ReportMaxDetailLines As Integer
        Get
            Return pReportMaxDetailLines
        End Get
        Set(value As Integer)
            pReportMaxDetailLines = value
        End Set
    End Property
    ''' <summary>
    ''' define if the first element of the check is screenshotted and shown in the result-file
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private pReportScreenshot As Boolean = False
    ''' <summary>
    ''' Browsable(False) hides this setting from the property grid.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DisplayName("Screenshot create")>
    <System.ComponentModel.Description("If a screenshot should be created from the first object (if available)." & vbNewLine & "Bestimmt, ob ein Screenshot vom ersten Element generiert und ausgegeben werden soll.")>
    <System.ComponentModel.Category("Function-Details")>
    Public Overridable Property ReportScreenshot As Boolean
        Get
            Return pReportScreenshot
        End Get
        Set(value As Boolean)
            pReportScreenshot = value
        End Set
    End Property
    ''' <summary>
    ''' HELPER: 'should add to output' flag
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private pReportResultType As CheckResult.ReportResultType = CheckResult.ReportResultType.ResultListType_Information
    ''' <summary>
    ''' Defaults to the information type; executeFunction passes the field to AddElement as the
    ''' result type.
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Report-result-type")>
    <System.ComponentModel.Description("Type of result in Report / Art des Ergebnisses im Bericht")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property ReportResultType() As CheckResult.ReportResultType
        Get
            Return pReportResultType
        End Get
        Set(value As CheckResult.ReportResultType)
            pReportResultType = value
        End Set
    End Property
#End Region

End Class

''' <summary>
''' Derived from CBoxBase_EntityList, whose list, grouping and report-table helpers executeFunction
''' calls in sequence.
''' </summary>
<Serializable()>
Public Class AcScriptObjects_3DItems : Inherits CBoxBase_EntityList
    ''' <summary>
    ''' set TORTERIORegAppName, this name has to be unique, so preferably a combination of the company-name and the function/tool-name
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property TORTERIORegAppName As String = "CBox_Advanced"
    ''' <summary>
    ''' The constant pToleranceZ below treats any Z within ±0.000001 as zero in matchesToList.
    ''' </summary>
    Public Overrides ReadOnly Property TORTERIORegAppID As String = "5930"
    ''' <summary>
    ''' Tolerance for checking Z-Values
    ''' </summary>
    ''' <remarks></remarks>
    Private Const pToleranceZ As Double = 0.000001
    ''' <summary>
    ''' defining a function to be used/called from ACAD-scripts
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property AcScriptItemName() As String
        Get
            ' Same language switch as in the dynamic-block check: an uppercased code starting with
            ' DE gives German.
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Elemente 3D bzw. Z ungleich 0"
            End If
            Return "Entities 3D or Z value not 0.00"
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return AcScriptItemGroupName & ": " & vbNewLine & "Elemente 3D bzw. Z ungleich 0"
            End If
            Return AcScriptItemGroupName & ": " & vbNewLine & "Entities 3D or Z value not 0.00"
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName() As String
        Get
            ' Returns the same structure-group name as the dynamic-block check.
            Return CBoxConstants.CBoxGroupName_DWGSTRUCTURE(CBoxBase.LanguageCodeAsInt)
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' optionally defines an item-name as it is displayed in the treeview (if empty BaseClass returns AcScriptItemName)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY() As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Elemente 3D bzw. Z ungleich 0"
            End If
            Return "Entities 3D or Z value not 0.00"
        End Get
    End Property

    ''' <summary>
    ''' defining a function description which appears in the tooltip-description of the treeview-selection
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim strReturn As String = ""
        ' As in the dynamic-block check, the closing paragraph points to the report function,
        ' because results are only buffered in memory.
        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
            strReturn = "Diese Funktion prüft auf Existenz von Objekten, die nicht auf Z=0 liegen bzw. Z-Größen <> 0 haben."
            strReturn &= vbNewLine & "Objekttypen und Anzahl der Vorkommen werden ausgegeben"
            strReturn &= vbNewLine
            strReturn &= vbNewLine & "Diese Funktion sammelt die Prüfergebnisse in einem Protokollbuffer (im Memory), um diese auszugeben, muss die Funktion '" & CBoxConstants.CBoxGroupName_DWGSTRUCTURE(CBoxBase.LanguageCodeAsInt) & " ==> Bericht erstellen/ausgeben (aus Protokollbuffer)' nachfolgend ausgeführt werden."
        Else
            strReturn = "This function verifies the existence of objects that are placed at Z <> 0.00 or which have a Z-size <> 0.00."
            strReturn &= vbNewLine & "Each of the object types will be reported."
            strReturn &= vbNewLine
            strReturn &= vbNewLine & "This function stores the analyzation results in a protocoll buffer (in memory), to export them into a word-file you have to run function '" & CBoxConstants.CBoxGroupName_DWGSTRUCTURE(CBoxBase.LanguageCodeAsInt) & " ==> Report build/save (from protocoll buffer)' after this module here so you get the DOCX-file created."
        End If
        Return strReturn
    End Function

    ''' <summary>
    ''' the date of the functions introduction (to get possibility to hide functions from date to date (i.e. inhouse-tools)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property DateFunctionIntroduction As String
        Get
            Return "2019-08-13"
        End Get
    End Property

    ''' <summary>
    ''' the date of last major update of the function (to get marked as updated in treeview-selection)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2022-08-30"
        End Get
    End Property

#Region "FUNCTION_DETAILS"
    ''' <summary>
    ''' Returns True without any setup; the Path argument is not used.
    ''' </summary>
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim result As Boolean = False
        Try
            result = True
        Catch ex As Exception

        End Try
        Return result
    End Function

    ''' <summary>
    ''' Runs the license check, then the list, grouping and table steps, each only if the previous
    ''' step produced something.
    ''' </summary>
    Public Overloads Overrides Function executeFunction(ByVal AcadDoc As Document) As Boolean
        Dim result As Boolean = True
        'check if license is OK
        If Not IsActivated(System.Reflection.Assembly.GetExecutingAssembly) Then GoTo LicensingFAILED

        ' Declared before the Try so that Finally can dispose whatever was acquired.
        Dim TrAct As Transaction = Nothing
        Dim ACADLock As DocumentLock = Nothing
        Try
            ' The document is locked first, and the transaction is started under that lock.
            ACADLock = AcadDoc.LockDocument

            ' Unlike the dynamic-block check, this transaction is committed explicitly once the
            ' report element has been added.
            TrAct = AcadDoc.Database.TransactionManager.StartTransaction
            'IMPORTANT: as we have no initialisation of this assembly
            '           we need to set FUNCTIONREGAPPNAME and FUNCTIONREGAPPID in the routine
            '           IsActivated in the CBoxMain (Cbox_Main.vb)
            Dim ExportDataSet As New DataSet

            '++++++++++++++++++++++++++++++
            '++++++++++++++++++++++++++++++
            'ENTETIES ON LAYERS
            '++++++++++++++++++++++++++++++
            '++++++++++++++++++++++++++++++
            'FIRST of all load matching objects to the memorylist (to search by enity based function)

            'SECOND load the DATA in a ordered LIST by the ENTITIESGroupName was determined
            Dim gList As List(Of myCheckItem) = getEntsToList(AcadDoc, TrAct, "")
            ' getEntsToList with an empty third argument builds the candidate list; a Nothing or
            ' empty list skips grouping and leaves the DataSet without tables.
            If gList IsNot Nothing AndAlso gList.Count > 0 Then
                ' A grouping result with zero groups also stops the chain here.
                Dim gEnts As myCheckItemsGrouped = getGroupedList(AcadDoc, TrAct, gList)
                If gEnts IsNot Nothing AndAlso gEnts.GroupCount > 0 Then
                    Dim reportdata As DataTable = createReportDataset(AcadDoc, TrAct, gEnts)
                    ' A table is added only when it has rows, so ExportDataSet.Tables.Count > 0
                    ' later serves as the has-content flag for AddElement.
                    If reportdata IsNot Nothing AndAlso reportdata.Rows.Count > 0 Then
                        ExportDataSet.Tables.Add(reportdata)
                    End If
                End If
            End If

            '03: CREATE report
            'Add the dataset as a report-element to the buffer WRITEDOC
            WriteDoc.AddElement(Me,
                            (ExportDataSet.Tables.Count > 0),
                            ReportResultType,
                            ExportDataSet,
                            ReportHeader,
                            ReportDesc,
                            ReportMaxDetailLines,
                            Nothing, Nothing, Nothing, ReportScreenshotSizePercent)
            '++++++++++++
            'SECOND step: Transaction COMMIT IMPORTANT
            TrAct.Commit() : TrAct.Dispose() : TrAct = Nothing

            'NO changes here
            result = True

        Catch ex As Exception
            ' An error in any step is logged with its exception, and the result becomes False.
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Berichterstellung.", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error creating report.", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End If
            result = False
        Finally
            '++++++++++++++++++++++++++++++++++
            '++++++++++++++++++++++++++++++++++
            'finalize / clean up
            If Not TrAct Is Nothing Then
                ' TrAct is still set here only if an exception occurred before the commit line
                ' cleared it, so the transaction is disposed uncommitted and any changes are
                ' rolled back.
                TrAct.Dispose() : TrAct = Nothing
            End If
            ' The lock is released last, after the transaction has ended.
            If Not ACADLock Is Nothing Then ACADLock.Dispose()
        End Try

        ' Normal return, which keeps control out of the licensing label below.
        Return result

' Reached only through the GoTo after a failed IsActivated check; it logs the module name and
' returns False.
LicensingFAILED:
        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
            TORTERIOMessaging.MessageAdd2("Modul nicht aktiviert (" & TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
        Else
            TORTERIOMessaging.MessageAdd2("Module not activated (" & TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End If
        result = False
        Return result
    End Function
    ''' <summary>
    ''' function to evaluate and decide if the particular entity CAN be AND MUST be tested with this function
    ''' </summary>
    ''' <param name="TrAct"></param>
    ''' <param name="DBEnt"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function matchesToList(ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, ByRef DBEnt As Autodesk.AutoCAD.DatabaseServices.DBObject) As Boolean
        ' Starts True, so an entity is kept unless its extents lie within the Z tolerance or
        ' cannot be read.
        Dim result As Boolean = True
        Try
            Dim BoundPoMin As Point3d = Nothing
            Dim BoundPoMax As Point3d = Nothing
            ' CType throws if DBEnt is not an Entity; the Catch then logs the error and the result
            ' stays True.
            Dim EntCheck As Entity = CType(DBEnt, Entity)
            ' BoundPoMin and BoundPoMax are read only when getObjectExtents returns True.
            If TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectExtents(EntCheck, BoundPoMin, BoundPoMax) Then
                ' Both corners must lie within ±pToleranceZ for the entity to be dropped. Example:
                ' a line from Z 0 to Z 0.0000005 is dropped, while a box with min Z 0 and max Z
                ' 2.5 is kept because 2.5 > 0.000001, and so is a flat entity at Z -0.01.
                If Math.Abs(BoundPoMin.Z) <= pToleranceZ AndAlso Math.Abs(BoundPoMax.Z) <= pToleranceZ Then
                    'within Z-range, so no need to proceed working with this item
                    result = False
                End If
            Else
                ' No extents are available, so the entity is not kept.
                result = False
            End If

        Catch ex As Exception
            ' Errors are logged per entity; result is not changed here, so the entity still counts
            ' as matching.
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Evaluierung von Element.", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error evaluating entity.", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End If
        End Try
        Return result
    End Function
#End Region

End Class
