' Counts the text, multiline text and block-attribute objects whose upper-cased content matches a
' wildcard pattern, then queues a small result table for the report writer. executeFunction first
' checks activation and that SearchText is set. It then locks the document, opens a read
' transaction and scans a selection set of text and insert objects. Each type gets its own counter
' in a dictionary, and a screenshot, handle and hyperlink are captured from the first match. The
' counts are copied into a DataSet and passed to WriteDoc.AddElement together with the report
' properties from the region below, which must be set before executeFunction runs.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports TORTERIO.TORTERIOAcadConn
Imports System.Drawing
Imports System.IO
Imports System.Reflection
Imports TORTERIO.TORTERIOTools

<Serializable()>
Public Class AcScriptObjects_DWGSTRUCTURE_SearchInText2
    Inherits CBoxBase

    Public Overrides ReadOnly Property AcScriptItemName() As String
        Get
            ' The language code picks the German text when it starts with "DE" in any case, so
            ' "de-AT" and "DE" both select German; any other code falls back to English.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Textsuche mit WildChar"
            Else
                Return "Textsearch with WildChar"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                ' The group name is built from the overriding AcScriptItemGroupName, so the
                ' description always carries the same group label as the one shown for grouping.
                Return Me.AcScriptItemGroupName & ": " & vbNewLine &
                       "Sucht nach bestimmten Textvorkommen/case-insensitive (Text, MText, Attribute ... in Modellbereich)"
            Else
                Return Me.AcScriptItemGroupName & ": " & vbNewLine &
                       "Search for specific text/case-insensitive (Text, MText, Attributes ... in model-space)"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName() As String
        Get
            ' The group label is looked up by the numeric language code instead of the "DE" prefix
            ' test used by the other text properties.
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_DWGSTRUCTURE(LanguageCodeAsInt)
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Sucht nach bestimmten Textvorkommen/case-insensitive (Text, MText, Attribute ... in Modellbereich)"
            Else
                Return "Search for specific text/case-insensitive (Text, MText, Attributes ... in model-space)"
            End If
        End Get
    End Property

    Public Overrides Function AcScriptItemDescriptionsLong() As String
        ' The text is built by concatenation, with vbNewLine separators giving one blank line
        ' after the first sentence. The group name is inserted so the text names the follow-up
        ' report function inside the same group.
        Dim StrReturn As String = ""

        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            StrReturn = "Diese Funktion ermittelt die Anzahl der Text-, MText-, Attributs--Objekte mit einem" &
                        " bestimmten Suchbegriff (nur Modellbereich)."
            StrReturn &= vbNewLine
            StrReturn &= vbNewLine & "Groß-/Kleinschreibung wird als gleich behandelt (case insensitive)"
            StrReturn &= vbNewLine & "Diese Funktion sammelt die Prüfergebnisse in einem Protokollbuffer" &
                                     " (im Memory), um diese auszugeben, muss die Funktion '" &
                                     CBoxToolsCAD.CBoxConstants.CBoxGroupName_DWGSTRUCTURE(LanguageCodeAsInt) &
                                     " ==> Bericht erstellen/ausgeben (aus Protokollbuffer)' nachfolgend" &
                                     " ausgeführt werden."
        Else
            StrReturn = "This function counts the number of text, mtext, attribute objects with a" &
                        " specific search text (model-space only)."
            StrReturn &= vbNewLine
            StrReturn &= vbNewLine & "Uppercase and lower-case letters are handled as equal" &
                                     " (case insensitive)"
            StrReturn &= vbNewLine & "This function stores the analyzation results in a protocoll buffer" &
                                     " (in memory), to export them into a word-file you have to run function" &
                                     " '" & CBoxToolsCAD.CBoxConstants.CBoxGroupName_DWGSTRUCTURE(LanguageCodeAsInt) &
                                     " ==> Report build/save (from protocoll buffer)' after this module" &
                                     " here so you get the DOCX-file created."
        End If

        Return StrReturn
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

    Public Overrides ReadOnly Property TORTERIORegAppName() As String
        Get
            Return "CBox_Advanced"
        End Get
    End Property

    Public Overrides ReadOnly Property TORTERIORegAppID() As String
        Get
            Return "5930"
        End Get
    End Property

    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        ' Stays False only if the Try block throws, and setting a Boolean cannot throw, so the
        ' function returns True whatever Path holds.
        Dim blnReturn As Boolean = False

        Try
            blnReturn = True
        Catch ex As Exception

        End Try

        Return blnReturn
    End Function

    Public Overrides Function executeFunction(ByVal AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean
        Dim blnReturn As Boolean = True
        ' The executing assembly is passed to IsActivated and is named again in the not-activated
        ' message, so activation is judged for this module's own assembly.
        Dim CurrentAssembly As Assembly = Assembly.GetExecutingAssembly

        ' Everything that touches the drawing runs only inside this branch; if the module is not
        ' activated, the Else part only posts a message and returns False.
        If Me.IsActivated(CurrentAssembly) = True Then
            ' blnReturn is always True here. This check stops a Nothing or empty search text
            ' before the ToUpper call below would fail on Nothing.
            If blnReturn = True AndAlso String.IsNullOrEmpty(pSearchText) = True Then
                blnReturn = False

                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2(
                        "Kein Text als Sichtext angegeben, Funktion abgebrochen.",
                        Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2(
                        "No value for searchtext defined, function cancelled.",
                        Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
                End If
            End If

            ' A False value here means the search text was rejected above, so no lock or
            ' transaction is opened and the function returns False.
            If blnReturn = True Then
                Dim Trans As Transaction = Nothing
                Dim DocLock As DocumentLock = Nothing

                Try
                    ' Both the pattern and each tested string are upper-cased before Like, which
                    ' makes the match case-insensitive. For example, "*abc*" becomes "*ABC*" and
                    ' matches "xAbCx" once that is upper-cased to "XABCX".
                    Dim strSearchText As String = pSearchText.ToUpper

                    ' The lock is taken before the transaction starts, and the Finally block
                    ' disposes them in reverse order: the transaction first, then the lock.
                    DocLock = AcadDoc.LockDocument
                    Trans = AcadDoc.Database.TransactionManager.StartTransaction()

                    ' The keys fixed here are the only ones indexed later, so a typo in any
                    ' dicText(...) key would throw a KeyNotFoundException and end up in the Catch
                    ' block.
                    Dim dicText As New Dictionary(Of String, Integer)

                    dicText.Add("MText", 0)
                    dicText.Add("Text", 0)
                    dicText.Add("Attribute", 0)

                    ' These three values describe only the first matching object and are passed to
                    ' the report even when they stay Nothing because nothing matched.
                    Dim bmpScreenshot As Bitmap = Nothing
                    Dim strHandle As String = Nothing
                    Dim strHyperLink As String = Nothing

                    'Objetsuche TEXT/MTEXT/INSERT
                    Dim sS As SelectionSet = TORTERIOAcTools.getSelectionSet_ByObjectType(AcadDoc.Editor,
                                                                                     "*TEXT,INSERT", "*", True, False, "")

                    ' A Nothing selection set or an empty one skips the scan, so all three counts
                    ' stay 0 and the report still receives a table of zeros.
                    If sS IsNot Nothing AndAlso sS.GetObjectIds.Length > 0 Then
                        For Each IDCurrent As ObjectId In sS.GetObjectIds
                            ' Invalid or erased ids are skipped because opening them inside the
                            ' transaction would fail.
                            If IDCurrent.IsValid = True AndAlso IDCurrent.IsErased = False Then
                                Dim dbCurrent As DBObject = Trans.GetObject(IDCurrent, OpenMode.ForRead)
                                ' Types are matched by their exact runtime name, not by
                                ' inheritance, so a subclass of DBText, MText or BlockReference
                                ' has a different name and falls through all three branches
                                ' without being counted.
                                Dim strClassName As String = dbCurrent.GetType.Name

                                If strClassName = GetType(DBText).Name Then
                                    Dim dbTxt As DBText = dbCurrent

                                    ' Like needs the whole string to fit the pattern. The pattern
                                    ' "ABC" matches only the text "abc" in any case, not "ABC
                                    ' DEF"; "ABC*" would match both.
                                    If dbTxt.TextString.ToUpper Like strSearchText Then
                                        dicText("Text") += 1

                                        ' first element with screenshot/link
                                        If bmpScreenshot Is Nothing Then
                                            If ReportScreenshot = True Then
                                                bmpScreenshot = CheckBase.TakeScreenshot(AcadDoc, dbCurrent, Nothing, False)
                                            End If

                                            If String.IsNullOrEmpty(strHandle) = True Then
                                                strHandle = Hex(dbCurrent.Handle.Value)

                                                strHyperLink = CheckBase.createHyperLink(Trans, dbCurrent.ObjectId)
                                            End If
                                        End If
                                    End If
                                ElseIf strClassName = GetType(MText).Name Then
                                    Dim dbMText As MText = dbCurrent

                                    ' MText.Text gives the content without its formatting codes,
                                    ' so inline codes in the raw contents do not get in the way of
                                    ' the pattern.
                                    If dbMText.Text.ToUpper Like strSearchText Then
                                        dicText("MText") += 1

                                        ' first element with screenshot/link
                                        If bmpScreenshot Is Nothing Then
                                            If ReportScreenshot = True Then
                                                bmpScreenshot = CheckBase.TakeScreenshot(AcadDoc, dbCurrent, Nothing, False)
                                            End If

                                            If String.IsNullOrEmpty(strHandle) = True Then
                                                strHandle = Hex(dbCurrent.Handle.Value)

                                                strHyperLink = CheckBase.createHyperLink(Trans, dbCurrent.ObjectId)
                                            End If
                                        End If
                                    End If
                                ElseIf strClassName = GetType(BlockReference).Name Then
                                    Dim dbB As BlockReference = dbCurrent

                                    ' A block reference with no attributes is counted nowhere;
                                    ' only its attributes can add to the "Attribute" counter.
                                    If dbB.AttributeCollection IsNot Nothing AndAlso
                                       dbB.AttributeCollection.Count > 0 Then
                                        ' Every matching attribute adds one, so a single block
                                        ' with three matching attributes raises the count by 3.
                                        For Each AttributeObjectId As ObjectId In dbB.AttributeCollection
                                            If AttributeObjectId.IsValid = True AndAlso
                                               AttributeObjectId.IsErased = False Then
                                                ' TryCast yields Nothing for an id that does not
                                                ' open as an AttributeReference, and the following
                                                ' check skips it without throwing.
                                                Dim attRef As AttributeReference =
                                                    TryCast(Trans.GetObject(AttributeObjectId, OpenMode.ForRead), AttributeReference)

                                                If attRef IsNot Nothing Then
                                                    ' Single-line attributes are tested on TextString;
                                                    ' multiline attributes replace that value with the
                                                    ' plain text of their MText form before the
                                                    ' comparison.
                                                    Dim strAttTextUP As String = attRef.TextString.ToUpper

                                                    If attRef.IsMTextAttribute = True Then
                                                        strAttTextUP = attRef.MTextAttribute.Text.ToUpper
                                                    End If

                                                    If strAttTextUP Like strSearchText Then
                                                        dicText("Attribute") += 1

                                                        ' first element with screenshot/link
                                                        If bmpScreenshot Is Nothing Then
                                                            If ReportScreenshot = True Then
                                                                ' The screenshot, handle and hyperlink for an
                                                                ' attribute match are taken from the owning block
                                                                ' reference (dbCurrent), not from the attribute
                                                                ' itself.
                                                                bmpScreenshot = CheckBase.TakeScreenshot(AcadDoc, dbCurrent, Nothing, False)
                                                            End If

                                                            If String.IsNullOrEmpty(strHandle) = True Then
                                                                strHandle = Hex(dbCurrent.Handle.Value)

                                                                strHyperLink = CheckBase.createHyperLink(Trans, dbCurrent.ObjectId)
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                        Next
                    End If

                    ' The table is added to a DataSet because WriteDoc.AddElement takes the data
                    ' as a DataSet.
                    Dim dsStor As New DataSet
                    Dim dtStor As DataTable
                    Dim dcType, dcCount As DataColumn
                    Dim drTypeCount As DataRow

                    dtStor = New DataTable("")

                    dcType = dtStor.Columns.Add("Type", GetType(String))
                    ' Count is a string column, so the integer counts are converted when they are
                    ' assigned; a count of 2 is stored as "2".
                    dcCount = dtStor.Columns.Add("Count", GetType(String))

                    dsStor.Tables.Add(dtStor)

                    ' The English captions are set first and overwritten for German. The column
                    ' names "Type" and "Count" stay fixed, which is what the row assignments below
                    ' index by.
                    dcCount.Caption = "Count"
                    dcType.Caption = "Type"

                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        dcCount.Caption = "Anzahl"
                        dcType.Caption = "Typ"
                    End If

                    ' One row per object type is added in the order Text, MText, Attribute,
                    ' regardless of the dictionary's insertion order.
                    drTypeCount = dtStor.NewRow

                    drTypeCount.Item("Type") = "Text"
                    drTypeCount.Item("Count") = dicText("Text")

                    dtStor.Rows.Add(drTypeCount)

                    drTypeCount = dtStor.NewRow

                    drTypeCount.Item("Type") = "MText"
                    drTypeCount.Item("Count") = dicText("MText")

                    dtStor.Rows.Add(drTypeCount)

                    drTypeCount = dtStor.NewRow

                    drTypeCount.Item("Type") = "Attribute"
                    drTypeCount.Item("Count") = dicText("Attribute")

                    dtStor.Rows.Add(drTypeCount)

                    ' Report element data
                    Dim blnChanges As Boolean = (dicText.Values.Sum > 0)
                    ' MemberwiseClone makes a shallow copy, so the report keeps its own object
                    ' whose value fields hold the current settings, while reference fields such as
                    ' strings are shared with this instance.
                    Dim objClone As CBoxBase = CType(Me.MemberwiseClone, CBoxBase)

                    ' The transaction only read objects, so committing simply ends it. Everything
                    ' the report needs has already been copied into plain values, the bitmap and
                    ' the strings.
                    Trans.Commit()

                    ' Report entities found by search
                    WriteDoc.AddElement(objClone, blnChanges, pReportResultType, dsStor, ReportHeader,
                                        ReportDesc, ReportMaxDetailLines, bmpScreenshot, strHandle, strHyperLink, 100)

                    blnReturn = True

                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIOAcConn.AcSendMessage("Bitte 'Bericht erstellen/ausgeben' starten, um die" &
                                                " Ausgabe in DOCX zu starten.", True, False, True)
                    Else
                        TORTERIOAcConn.AcSendMessage("Please start 'Report build/save' to export" &
                                                " the results into a DOCX-file.", True, False, True)
                    End If
                Catch ex As Exception
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2(
                        "Error in: " & AcScriptItemName, ex,
                        TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)

                    blnReturn = False
                Finally
                    ' Both objects are checked for Nothing because an exception can occur before
                    ' the lock or the transaction was obtained.
                    If Trans IsNot Nothing Then
                        Trans.Dispose()
                    End If

                    If DocLock IsNot Nothing Then
                        DocLock.Dispose()
                    End If
                End Try
            End If
        Else
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOTools.TORTERIOMessaging.MessageAdd2(
                    "Modul nicht aktiviert (" &
                    TORTERIORegAppName & "/" & Assembly.GetExecutingAssembly.GetName.Name & ").",
                    Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2(
                    "Module not activated (" &
                    TORTERIORegAppName & "/" & Assembly.GetExecutingAssembly.GetName.Name & ").",
                    Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
            End If

            ' A non-activated module always reports failure, even though nothing was attempted.
            blnReturn = False
        End If

        Return blnReturn
    End Function

#Region "read/write Properties"

    ''' <summary>
    ''' Starts as Nothing, which executeFunction rejects just like an empty string. The value is
    ''' used as a VB Like pattern, so *, ?, # and [...] act as wildcards.
    ''' </summary>
    Private pSearchText As String

    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Searchtext")>
    <System.ComponentModel.Description("Searchtext (wildchar allowed) / Suchtext (Wildchar zulässig)")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property SearchText() As String
        Get
            Return pSearchText
        End Get
        Set(ByVal Value As String)
            pSearchText = Value
        End Set
    End Property

    ''' <summary>
    ''' Passed unchanged to WriteDoc.AddElement; its description says an empty header falls back to
    ''' the function name.
    ''' </summary>
    Private pReportHeader As String = ""

    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Report-Header")>
    <System.ComponentModel.Description("Report Header for this type of check (if empty then function-name" &
                                       " will be used)." & vbNewLine &
                                       "Bericht-Überschrift (wenn leer wird Funktions-Name verwendet).")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property ReportHeader() As String
        Get
            Return pReportHeader
        End Get
        Set(ByVal Value As String)
            pReportHeader = Value
        End Set
    End Property

    ''' <summary>
    ''' Passed unchanged to the report writer as the description of this check's section.
    ''' </summary>
    Private pReportDesc As String = ""

    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Report-Description")>
    <System.ComponentModel.Description("Report decsription for this type of check (if empty then function-description" &
                                       " will be used)." & vbNewLine &
                                       "Bericht-Überschrift (wenn leer wird Funktions-Beschreibung verwendet).")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property ReportDesc() As String
        Get
            Return pReportDesc
        End Get
        Set(ByVal Value As String)
            pReportDesc = Value
        End Set
    End Property

    ''' <summary>
    ''' Forwarded as the detail-line limit; the property description treats 0 or less as no limit,
    ''' and this class does not check the value itself.
    ''' </summary>
    Private pReportMaxDetailLines As Integer = 0

    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Max Number of Lines")>
    <System.ComponentModel.DefaultValue(0)>
    <System.ComponentModel.Description("Maximum number of detail-lines in report, value <= 0" &
                                       " means 'report all lines'." & vbNewLine &
                                       "Maximale Anzahl der auszugebenden Zeilen, Werte <= 0" &
                                       " steht für 'alle Zeilen ausgeben'.")>
    <System.ComponentModel.Category("Function-Details: Report")>
    Public Overridable Property ReportMaxDetailLines As Integer
        Get
            Return pReportMaxDetailLines
        End Get
        Set(ByVal Value As Integer)
            pReportMaxDetailLines = Value
        End Set
    End Property

    ''' <summary>
    ''' When True, a screenshot of the first matching object (or its block reference, for
    ''' attributes) is taken during the scan; when False, the report gets Nothing for the image.
    ''' </summary>
    Private pReportScreenshot As Boolean = True

    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Screenshot create")>
    <System.ComponentModel.Description("If a screenshot should be created from the first object (if available)." & vbNewLine &
                                       "Bestimmt, ob ein Screenshot vom ersten Element generiert und ausgegeben werden soll.")>
    <System.ComponentModel.Category("Function-Details")>
    Public Overridable Property ReportScreenshot As Boolean
        Get
            Return pReportScreenshot
        End Get
        Set(ByVal Value As Boolean)
            pReportScreenshot = Value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to None and is passed as the result type of the report element; this class does not
    ''' interpret it.
    ''' </summary>
    Private pReportResultType As CheckResult.ReportResultType = CheckResult.ReportResultType.None

    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Report-result-type")>
    <System.ComponentModel.Description("Type of result in Report / Art des Ergebnisses im Bericht")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property ReportResultType As CheckResult.ReportResultType
        Get
            Return pReportResultType
        End Get
        Set(ByVal Value As CheckResult.ReportResultType)
            pReportResultType = Value
        End Set
    End Property

#End Region

End Class
