' Finds the named block definitions in a drawing whose names fail a user-supplied list of allowed
' names or wildcard patterns, and records each one with its reference count as a report table. The
' single property LayerFilterAllowed fills the private field pBlockFilterAllowed, which
' executeFunction later splits into entries. executeFunction locks the document, reads the block
' table inside a transaction, collects offending names into a dictionary, and turns that into a
' DataSet. It hands the DataSet to WriteDoc.AddElement, so a separate report step must run
' afterwards to produce output. The inherited per-entity hook matchesToList is not used to decide
' matches.
Imports System.ComponentModel
Imports CBoxToolsCAD.CBoxConstants
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOTools
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices

''' <summary>
''' The class is marked Serializable and its settings are exposed to a property grid through
''' attributes. Inherited settings that do not apply are hidden further down. It is flagged as
''' outdated by isOutdated.
''' </summary>
<Serializable()> _
Public Class AcScriptObjects_BlocknamesNotMatching
    Inherits CBoxBase_EntityList
    Sub New()
    End Sub
#Region "ICBox_Check"
    ''' <summary>
    ''' Every display text in this class picks German when LanguageCodeShort starts with "DE" in any
    ''' case, and English otherwise. Name and description here return identical text.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemName() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return AcScriptItemGroupName & ": " & ControlChars.NewLine & "Blocknamen, welche nicht zulässig sind"
            Else
                Return AcScriptItemGroupName & ": " & ControlChars.NewLine & "Block-names not matching the filter"
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return AcScriptItemGroupName & ": " & ControlChars.NewLine & "Blocknamen, welche nicht zulässig sind"
            Else
                Return AcScriptItemGroupName & ": " & ControlChars.NewLine & "Block-names not matching the filter"
            End If
        End Get
    End Property
    ''' <summary>
    ''' The group name is looked up by LanguageCodeAsInt and prefixes both the item name and the
    ''' description.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemGroupName() As String
        Get
            Return CBoxGroupName_DWGSTRUCTURE(LanguageCodeAsInt)
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemEnabled() As Boolean
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Returns True unconditionally and is hidden from the grid, matching the "replaced by"
    ''' sentence that opens AcScriptItemDescriptionsLong.
    ''' </summary>
    <Browsable(False)>
    Public Overrides ReadOnly Property isOutdated() As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Blocknamen, welche nicht zulässig sind"
            Else
                Return "Block-names not matching the filter"
            End If
        End Get
    End Property
    ''' <summary>
    ''' Builds the long help text line by line. It includes the group name at run time so the
    ''' referenced report function is named as the user sees it.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim mDoku As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            mDoku = "Ersetzt durch 'Elemente gruppiert nach Layer und/oder nach Objekttyp'."
            mDoku = mDoku & ControlChars.NewLine &
                "Diese Funktion vergleicht alle Blöcke in der DWG mit dem Filter der zulässigen Blocknamen."
            mDoku = mDoku & ControlChars.NewLine &
                "Unzulässige Blocknamen werden ausgegeben, die Definitionen sowie die Anzahl der Einfügungen"
            mDoku = mDoku & ControlChars.NewLine
            mDoku = mDoku & ControlChars.NewLine &
                "Diese Funktion sammelt die Prüfergebnisse in einem Protokollbuffer (im Memory), um diese auszugeben, muss die Funktion '" &
                CBoxGroupName_DWGSTRUCTURE(LanguageCodeAsInt) &
                " ==> Bericht erstellen/ausgeben (aus Protokollbuffer)' nachfolgend ausgeführt werden."
        Else
            mDoku = "Replaced by 'Entities grouped by layer and/or by object type'"
            mDoku = mDoku & ControlChars.NewLine &
                "This function verifies each block if the name matches with the filter of allowed block-names."
            mDoku = mDoku & ControlChars.NewLine &
                "Each block-name not matching will be reported, the block-definition as well as the number of insertions."
            mDoku = mDoku & ControlChars.NewLine
            mDoku = mDoku & ControlChars.NewLine &
                "This function stores the analyzation results in a protocoll buffer (in memory), to export them into a word-file you have to run function '" &
                CBoxGroupName_DWGSTRUCTURE(LanguageCodeAsInt) &
                " ==> Report build/save (from protocoll buffer)' after this module here so you get the DOCX-file created."
        End If
        Return mDoku
    End Function
    Public Overrides ReadOnly Property DateFunctionIntroduction() As String
        Get
            Return "2019-08-13"
        End Get
    End Property
    Public Overrides ReadOnly Property DateFunctionLastUpdate() As String
        Get
            Return "2022-08-30"
        End Get
    End Property
    ''' <summary>
    ''' This registration name, together with the assembly name, appears in the "not activated"
    ''' message built in executeFunction.
    ''' </summary>
    Public Overrides ReadOnly Property TORTERIORegAppName() As String = "CBox_Advanced"
    Public Overrides ReadOnly Property TORTERIORegAppID() As String = "5930"
    ''' <summary>
    ''' Reports success without using Path or doing any setup.
    ''' </summary>
    Public Overrides Function initAssembly(Path As String) As Boolean
        initAssembly = False
        Try
            initAssembly = True
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Returns False when the module is not activated, when the filter is empty, or when anything
    ''' in the scan throws. It returns True only after the results were handed to WriteDoc.
    ''' </summary>
    Public Overrides Function executeFunction(AcadDoc As Document) As Boolean
        Dim mOK As Boolean = True
        If Me.IsActivated(System.Reflection.Assembly.GetExecutingAssembly) Then
            ' pBlockFilterAllowed starts as "" and the setter trims it, so a filter that is blank
            ' or only spaces stops here before the document is locked.
            If (pBlockFilterAllowed.Trim.Length = 0) Then
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOMessaging.MessageAdd2("Kein Blocknamenfilter angegeben", Nothing, TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
                Else
                    TORTERIOMessaging.MessageAdd2("No block-name filter defined", Nothing, TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
                End If
                mOK = False
            End If
            If mOK Then
                ' Entries may be separated by ";" or ",". Each entry is trimmed, so "A; B"
                ' yields "B". A doubled or trailing separator yields an empty entry, which
                ' matches only an empty name.
                Dim mBlockNamesAllowed As String() = pBlockFilterAllowed.Trim.ToUpper.Replace(";", ",").Split(","c).Select(Function(s) s.Trim).ToArray
                ' Both handles start as Nothing so the outer Finally can tell whether each was
                ' actually acquired before the failure point.
                Dim TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
                Dim DBLock As DocumentLock = Nothing
                Try
                    Try
                        ' The lock is taken before the transaction and released after it in the
                        ' Finally, keeping the document locked for the transaction's whole life.
                        DBLock = AcadDoc.LockDocument
                        TrAct = AcadDoc.Database.TransactionManager.StartTransaction
                        ' Keys are the original-case block names. Block table names are unique, so
                        ' Add cannot meet a duplicate key here.
                        Dim mBlocksNotAllowed As Generic.Dictionary(Of String, Integer) =
                            New Generic.Dictionary(Of String, Integer)
                        'collect the block-defs not matching
                        Dim BT As Autodesk.AutoCAD.DatabaseServices.BlockTable =
                            DirectCast(TrAct.GetObject(AcadDoc.Database.BlockTableId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead),
                            Autodesk.AutoCAD.DatabaseServices.BlockTable)
                        For Each BTEntry As Autodesk.AutoCAD.DatabaseServices.ObjectId In BT
                            ' Ids that are invalid or erased are skipped before GetObject, which
                            ' would otherwise fail on them.
                            If BTEntry.IsValid AndAlso Not BTEntry.IsErased Then
                                Dim BTRact As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord =
                                    DirectCast(TrAct.GetObject(BTEntry, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead),
                                    Autodesk.AutoCAD.DatabaseServices.BlockTableRecord)
                                ' Only ordinary named blocks are judged. Proxies, anonymous blocks
                                ' such as dynamic-block copies, xref and overlay definitions, and
                                ' layout blocks like *Model_Space are never reported.
                                If Not BTRact.IsAProxy AndAlso
                                    Not BTRact.IsAnonymous AndAlso
                                    Not BTRact.IsFromExternalReference AndAlso
                                    Not BTRact.IsFromOverlayReference AndAlso
                                    Not BTRact.IsLayout Then
                                    Dim mBlockName As String = BTRact.Name
                                    ' Both the block name and every filter entry are upper-cased,
                                    ' so matching ignores case even though Like compares binary by
                                    ' default.
                                    Dim mBlockNameToEval As String = BTRact.Name.ToUpper
                                    Dim mBlockNameOK As Boolean = False
                                    ' An entry matches either by plain equality or as a Like
                                    ' pattern. Equality comes first because Like treats [, # and ?
                                    ' as pattern characters. For example, entry "DOOR#1" matches a
                                    ' block named "Door#1" only through equality, since in Like
                                    ' "#" requires a digit. With filter "a*;TITLE", a block
                                    ' "Anchor" passes through "A*", while "Frame" fails both
                                    ' entries and is recorded.
                                    For Each mValidBlockName As String In mBlockNamesAllowed
                                        If mBlockNameToEval = mValidBlockName Then
                                            mBlockNameOK = True
                                        Else
                                            If mBlockNameToEval Like mValidBlockName Then
                                                mBlockNameOK = True
                                            End If
                                        End If
                                        ' The first matching entry ends the search; later entries
                                        ' cannot change the result.
                                        If mBlockNameOK Then
                                            Exit For
                                        End If
                                    Next
                                    If Not mBlockNameOK Then
                                        'this block-name is not valid, so collect as bad name
                                        Dim mCount As Integer = BTRact.GetBlockReferenceIds(False, True).Count
                                        mBlocksNotAllowed.Add(mBlockName, mCount)
                                    End If
                                End If
                            End If
                        Next
                        ' The table name is empty and both columns are strings. The count is
                        ' converted with ToString before being written.
                        Dim ds As Data.DataSet = New Data.DataSet
                        Dim dt As Data.DataTable = New Data.DataTable("")
                        ds.Tables.Add(dt)
                        ' Only the second column header changes with language. The same branch
                        ' must be used when filling rows below, or the column lookup by name would
                        ' fail.
                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            dt.Columns.Add("Blockname", GetType(String))
                            dt.Columns.Add("Anzahl", GetType(String))
                        Else
                            dt.Columns.Add("Blockname", GetType(String))
                            dt.Columns.Add("Count", GetType(String))
                        End If
                        ' When nothing is found, an empty table is still passed on, with this flag
                        ' False so the report entry can show that no findings exist.
                        Dim mResultsExists As Boolean = (mBlocksNotAllowed.Count > 0)
                        For Each mblck As KeyValuePair(Of String, Integer) In mBlocksNotAllowed
                            Dim dr As Data.DataRow = dt.NewRow
                            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                dr("Blockname") = mblck.Key
                                dr("Anzahl") = mblck.Value.ToString
                            Else
                                dr("Blockname") = mblck.Key
                                dr("Count") = mblck.Value.ToString
                            End If
                            dt.Rows.Add(dr)
                        Next
                        'create output data
                        WriteDoc.AddElement(Me,
                                            mResultsExists,
                                            Me.ReportResultType,
                                            ds,
                                            Me.ReportHeader,
                                            Me.ReportDesc,
                                            Me.ReportMaxDetailLines,
                                            Nothing,
                                            Nothing,
                                            Nothing,
                                            100)
                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            TORTERIOAcConn.AcSendMessage("Bitte 'Bericht erstellen/ausgeben' starten, um die Ausgabe in DOCX zu starten.", True, False, True)
                        Else
                            TORTERIOAcConn.AcSendMessage("Please start 'Report build/save' to export the results into a DOCX-file.", True, False, True)
                        End If
                        mOK = True
                    Catch ex As Exception
                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            TORTERIOMessaging.MessageAdd2("Fehler bei Evaluierung ungültiger Blocknamen.", ex, TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
                        Else
                            TORTERIOMessaging.MessageAdd2("Error evaluating invalid block-names.", ex, TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
                        End If
                        mOK = False
                    End Try
                Finally
                    ' The transaction is disposed without Commit. Every object was opened ForRead,
                    ' so no change is lost, and it is released before the document lock.
                    If TrAct IsNot Nothing Then
                        TrAct.Dispose()
                        TrAct = Nothing
                    End If
                    If DBLock IsNot Nothing Then DBLock.Dispose()
                End Try
            End If
        Else
            ' The message names the registration app and the executing assembly so the missing
            ' activation can be identified.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Modul nicht aktiviert (" &
                                         TORTERIORegAppName & "/" &
                                         System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").",
                                         Nothing, TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
            Else
                TORTERIOMessaging.MessageAdd2("Module not activated (" &
                                         TORTERIORegAppName & "/" &
                                         System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").",
                                         Nothing, TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
            End If
            mOK = False
        End If
        Return mOK
    End Function
    ''' <summary>
    ''' Returns False for every entity. This check works from the block table inside executeFunction
    ''' rather than entity by entity.
    ''' </summary>
    Public Overrides Function matchesToList(ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, ByRef DBEnt As Autodesk.AutoCAD.DatabaseServices.DBObject) As Boolean
        Return False
    End Function
#End Region

#Region "local_variables"
    ''' <summary>
    ''' The grid label and description refer to block names even though the property name mentions
    ''' layers. Entries may be separated by ";" or "," and may use Like wildcards.
    ''' </summary>
    <Browsable(True)>
    <DisplayName("Blockname-Filter")>
    <Description("This defines which block-names are allowed (wildchar allowed, multiple names to be separated with ';'). " & ControlChars.NewLine &
                 "Blocknamen, die zulässing sind (Wildchar zulässig, Mehrfachangaben mit Strichpunkt ';' getrennt).")>
    <Category("Function-Details")>
    <Editor(GetType(CBoxToolsCAD.CBoxTypeConverters.FTextEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property LayerFilterAllowed As String
        Set(value As String)
            ' The value is trimmed on storage, so the empty-filter test in executeFunction sees
            ' only real content.
            pBlockFilterAllowed = value.Trim
        End Set
        Get
            Return pBlockFilterAllowed
        End Get
    End Property
#End Region
    ''' <summary>
    ''' These inherited settings are hidden from the property grid because the block-name scan reads
    ''' none of them except the two report values passed to WriteDoc.
    ''' </summary>
    <Browsable(False)>
    Public Overrides Property LayerFilter() As String
    <Browsable(False)>
    Public Overrides Property ObjectTypeFilter() As String
    <Browsable(False)>
    Public Overrides Property ModelspaceOnly() As Boolean
    <Browsable(False)>
    Public Overrides Property ReportResultType() As CheckResult.ReportResultType
    <Browsable(False)>
    Public Overrides Property ReportMaxDetailLines() As Integer
    <Browsable(False)>
    Public Overrides Property ReportHandleWithLink() As Boolean
    <Browsable(False)>
    Public Overrides Property ReportScreenshot() As Boolean
    <Browsable(False)>
    Public Overrides Property ReportScreenshotSizePercent() As Integer
    <Browsable(False)>
    Public Overrides Property ReportScreenshotContrastPercent() As Integer
    <Browsable(False)>
    Public Overrides Property ReportScreenshotBrightnessPercent() As Integer

    ''' <summary>
    ''' Defaults to "" so a new instance fails the empty-filter check instead of matching nothing.
    ''' </summary>
    Private pBlockFilterAllowed As String = ""
End Class
