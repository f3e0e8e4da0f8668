' Defines three script modules that plug into a shared report framework. The first lists entities
' placed on paper-space layouts. The second sets global screenshot overrides for later reports.
' The third counts Text and MText objects that contain a search string. The two counting modules
' take a document lock and a transaction, gather results into a DataSet and hand it to
' WriteDoc.AddElement, which buffers the entry in memory, so a separate report-build function must
' run afterwards to write the DOCX file. The override module only copies its property values into
' WriteDoc, so it must run before the report functions it is meant to affect.
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Drawing
Imports TORTERIO.CBox.CBoxBase
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Colors
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcConn
Imports SF = TORTERIO.TORTERIOTools.TORTERIOStringLib
Imports CBoxToolsCAD.CBoxConstants
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOTools


''' <summary>
''' Lists entities in layouts except viewports, tags each one with its layout name, groups the list
''' and buffers one report entry. The entity list itself comes from the inherited getEntsToList.
''' </summary>
<Serializable()>
Public Class AcScriptObjects_PaperSpaceElements
    Inherits TORTERIO.CBox.CBoxBase_EntityList

    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            ' Any short code starting with "DE", in any letter case, selects German; every other
            ' code, including an unknown or empty one, falls back to English.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Elemente in Layouts (Papierbereich ohne Ansichtsfenster)"
            Else
                Return "Entities in Layouts (paper-space without viewport)"
            End If

        End Get
    End Property
    ''' <summary>
    ''' Prefixes the group name and a line break, so the description shows which group the module
    ''' belongs to.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return AcScriptItemGroupName & ": " & vbCrLf & "Elemente in Layouts (Papierbereich ohne Ansichtsfenster)"
            Else
                Return AcScriptItemGroupName & ": " & vbCrLf & "Entities in Layouts (paper-space without viewport)"
            End If

        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            ' The group name comes from a lookup indexed by the numeric language code; all three
            ' modules in this file use the same group.
            Return CBoxGroupName_DWGSTRUCTURE(LanguageCodeAsInt)
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            ' Always enabled; the module states no precondition on the drawing.
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Elemente in Layouts (Papierbereich ohne Ansichtsfenster)"
            Else
                Return "Entities in Layouts (paper-space without viewport)"
            End If

        End Get
    End Property

    ''' <summary>
    ''' The help text points the user to the separate report-build function, because this module
    ''' only fills the in-memory buffer.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String

        Dim vTxt As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            vTxt = "Diese Funktion ermittelt die Anzahl der Elemente in Layouts/Papierbereich (ohne Ansichtsfensterelemente)."
            vTxt &= vbCrLf
            vTxt &= vbCrLf & "Diese Funktion sammelt die Prüfergebnisse in einem Protokollbuffer (im Memory), um diese auszugeben, muss die Funktion '" & CBoxGroupName_DWGSTRUCTURE(LanguageCodeAsInt) & " ==> Bericht erstellen/ausgeben (aus Protokollbuffer)' nachfolgend ausgeführt werden."
        Else
            vTxt = "This function counts the number of objects in layouts/paperspace (except if viewports)."
            vTxt &= vbCrLf
            vTxt &= vbCrLf & "This function stores the analyzation results in a protocoll buffer (in memory), to export them into a word-file you have to run function '" & CBoxGroupName_DWGSTRUCTURE(LanguageCodeAsInt) & " ==> Report build/save (from protocoll buffer)' after this module here so you get the DOCX-file created."
        End If

        Return vTxt

    End Function

    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2020-05-10"
        End Get
    End Property

    ''' <summary>
    ''' Does no setup work and ignores Path; the result is True because nothing inside the Try can
    ''' throw.
    ''' </summary>
    Public Overrides Function initAssembly(Path As String) As Boolean
        initAssembly = False
        Try

            initAssembly = True

        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Works only when IsActivated approves the executing assembly; otherwise it posts a "not
    ''' activated" message and returns False. On success it returns True after committing. Any
    ''' exception during collection or reporting is posted through TORTERIOMessaging and returns
    ''' False. In every case the Finally block releases the transaction and the lock.
    ''' </summary>
    Public Overrides Function executeFunction(AcadDoc As Document) As Boolean

        executeFunction = True 'init with true, must stay true to document success
        ' The executing assembly is handed to the activation check, so activation is decided per
        ' module assembly rather than per drawing.
        Dim CurrentModuleAssembly = Reflection.Assembly.GetExecutingAssembly()

        If Me.IsActivated(CurrentModuleAssembly) Then


            Dim lockDoc As DocumentLock = Nothing
            Dim trx As Transaction = Nothing

            Try
                ' The lock is taken before the transaction starts, and Finally disposes the
                ' transaction before the lock, so all database access happens inside the lock.
                lockDoc = AcadDoc.LockDocument
                trx = AcadDoc.Database.TransactionManager.StartTransaction



                Dim DSet As New DataSet

                ' A Nothing or empty list skips grouping and goes straight to AddElement with an
                ' empty DataSet, so the module still records an entry, with its found flag False.
                Dim ocl As List(Of myCheckItem) = getEntsToList(AcadDoc, trx, "")

                'write the main report-element into protocoll-document 
                ' check if data is available, and if so, if the sum is at least greater than 0

                If ocl IsNot Nothing AndAlso ocl.Count > 0 Then


                    ' Key under which each item's layout name is stored in the extra column.
                    Dim LayoutColumn As String = "Layout"

                    'add a layoutname per row in list
                    For Each oli As myCheckItem In ocl
                        Dim newInfo As New Dictionary(Of String, Object)

                        ' Walks from the entity to its owning block record and then to that
                        ' record's layout to find the layout name, opening each object read-only
                        ' because nothing is changed. Example: an entity owned by the block of a
                        ' layout named "A1" gets Layout = "A1".
                        Dim En As Entity = trx.GetObject(oli.ObjectID, OpenMode.ForRead)
                        Dim Bt As BlockTableRecord = trx.GetObject(En.OwnerId, OpenMode.ForRead)
                        Dim Ly As Layout = trx.GetObject(Bt.LayoutId, OpenMode.ForRead)

                        newInfo.Add(LayoutColumn, Ly.LayoutName)

                        ' The layout column is attached to every item before grouping, so the
                        ' value is already present when getGroupedList runs.
                        oli.addColumns(newInfo)


                    Next


                    'get groups into the list
                    Dim ocgl As myCheckItemsGrouped = getGroupedList(AcadDoc, trx, ocl)


                    If ocgl IsNot Nothing AndAlso ocgl.GroupCount > 0 Then
                        ' Only a table with at least one row is added; an empty grouped result
                        ' leaves DSet with no tables and turns the found flag passed to AddElement
                        ' to False.
                        Dim tabDataNew As DataTable = createReportDataset(AcadDoc, trx, ocgl)
                        If tabDataNew IsNot Nothing AndAlso tabDataNew.Rows.Count > 0 Then
                            DSet.Tables.Add(tabDataNew)
                        End If
                    End If

                End If

                'add results to report
                WriteDoc.AddElement(Me, DSet.Tables.Count > 0, ReportResultType, DSet, ReportHeader, ReportDesc, ReportMaxDetailLines, Nothing, Nothing, Nothing, ReportScreenshotSizePercent)

                'save all settings in AutoCad
                trx.Commit()
                ' Setting trx to Nothing after disposing it stops the Finally block from disposing
                ' it a second time.
                trx.Dispose() : trx = Nothing

                Return True

            Catch ex As Exception
                ' Localized error text; the exception object is passed along so its details reach
                ' the message log.
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOMessaging.MessageAdd2("Fehler bei Berichterstellung.", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                Else
                    TORTERIOMessaging.MessageAdd2("Error creating report.", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                End If
                Return False
            Finally
                If trx IsNot Nothing Then trx.Dispose() : trx = Nothing
                If lockDoc IsNot Nothing Then lockDoc.Dispose() : lockDoc = Nothing
            End Try

        Else
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Modul nicht aktiviert (" & TORTERIORegAppName & "/" & Reflection.Assembly.GetExecutingAssembly().GetName().Name & ").", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            Else
                TORTERIOMessaging.MessageAdd2("Module not activated (" & TORTERIORegAppName & "/" & Reflection.Assembly.GetExecutingAssembly().GetName().Name & ").", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End If

            Return False
        End If

    End Function

    ''' <summary>
    ''' Keeps an entity only if its runtime type is not exactly Viewport and the name of its owning
    ''' block, compared in upper case, is not "*MODEL_SPACE". Because the type test uses Equals on
    ''' the exact type, types derived from Viewport would not be excluded. The first line converts
    ''' DBEnt to Entity, which throws for a DBObject that is not an Entity. Example: a Line on a
    ''' layout passes, while a Line in model space is rejected.
    ''' </summary>
    Public Overrides Function matchesToList(ByRef TrAct As Transaction, ByRef DBEnt As DBObject) As Boolean
        Dim AcEnt As Entity = DBEnt
        Return Not DBEnt.GetType.Equals(GetType(Viewport)) AndAlso AcEnt.BlockName.ToUpper <> "*MODEL_SPACE"
    End Function

    ''' <summary>
    ''' Browsable(False) hides this property from the property grid, so users cannot change it from
    ''' the module settings.
    ''' </summary>
    <Browsable(False)>
    Public Overrides Property ModelspaceOnly() As Boolean

End Class

''' <summary>
''' Does no drawing work. Running it copies its four settings into WriteDoc's global overrides,
''' which the report functions executed afterwards then see.
''' </summary>
<Serializable()>
Public Class AcScriptObjects_reportOverrides
    Inherits TORTERIO.CBox.CBoxBase

    ''' <summary>
    ''' The defaults are screenshots on, a white background, the background not overwritten and
    ''' overrides kept after the report. They match the DefaultValue(False) attributes on the
    ''' Boolean properties, so the property grid marks only changed values.
    ''' </summary>
    Private pScreenshot_DisableAll As Boolean = False
    Private pScreenshot_BackgroundColor As Drawing.Color = System.Drawing.Color.White
    Private pScreenshot_BackgroundColor_Overwrite As Boolean = False
    Private pOverridesResetAfterReportOutput As Boolean = False

    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Bericht Überschreibungen global"
            Else
                Return "Report overrides (global)"
            End If

        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                ' The "02" label here matches the display name below; keep the two in step when
                ' changing either.
                Return AcScriptItemGroupName & ": " & vbCrLf & "02 Reportbasis: Bericht Überschreibungen global"
            Else
                Return AcScriptItemGroupName & ": " & vbCrLf & "02 report basics: Report overrides (global)"
            End If

        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            Return CBoxGroupName_DWGSTRUCTURE(LanguageCodeAsInt)
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "02 Reportbasis: Bericht Überschreibungen global"
            Else
                Return "02 report basics: Report overrides (global)"
            End If

        End Get
    End Property

    Public Overrides Function AcScriptItemDescriptionsLong() As String

        Dim vTxt As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            vTxt = "Diese Funktion überschreibt global die Einstellungen der Einzelberichte."
            vTxt &= vbCrLf
            vTxt &= vbCrLf & "Damit können global Einstellungen wie z.B. erzeugen von Screenshots, Umstellen der Screenshot-Hintergrundfarbe, u.v.m. überschrieben werden und wirken sich auf alle nachfolgenden CBox-Analysefunktionen aus."
        Else
            vTxt = "This function overwrites the settings (some) inside the report creation functions."
            vTxt &= vbCrLf
            vTxt &= vbCrLf & "Using this gives the option to globally change screenshot generation, screenshot background color, and so overwrites the settings in each of the following CBox analysation functions."
        End If

        Return vTxt

    End Function

    ''' <summary>
    ''' Does no setup work and ignores Path; it returns True because the Try body cannot throw.
    ''' </summary>
    Public Overrides Function initAssembly(Path As String) As Boolean
        initAssembly = False
        Try

            initAssembly = True

        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Copies the four properties into WriteDoc and returns the preset True through the function
    ''' name. If any assignment throws, a localized message naming this module is posted and False
    ''' is returned, while assignments made before the failure stay in effect.
    ''' </summary>
    Public Overrides Function executeFunction(AcadDoc As Document) As Boolean

        executeFunction = True 'init with true, must stay true to document success

        Try

            WriteDoc.Overrides_ScreenshotCreationDisable = Me.Screenshot_DisableAll
            WriteDoc.Overrides_ScreenshotBackgroundColor_DoOverwrite = Me.Screenshot_BackgroundColor_Overwrite
            ' The colour is copied even when the overwrite flag is False; the flag set on the line
            ' before travels alongside it as a separate setting.
            WriteDoc.Overrides_ScreenshotBackGroundColor = Me.Screenshot_BackgroundColor
            WriteDoc.Overrides_ResetOverridesAfterReport = Me.OverridesResetAfterReportOutput


        Catch ex As Exception
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Fehler aufgetreten in " & AcScriptItemName, ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            Else
                TORTERIOMessaging.MessageAdd2("Error occured in " & AcScriptItemName, ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End If
            Return False
        End Try


    End Function


    <Browsable(True)>
    <DefaultValue(False)>
    <System.ComponentModel.DisplayName("Screenshots - global disable")>
    <System.ComponentModel.Description("Disable all screenshots in the following reports." & vbCrLf &
                                      "Deaktivieren aller Screenshot-Erzeugungen in den nachfolgenden Berichten.")>
    <System.ComponentModel.Category("Function-Details")>
    Property Screenshot_DisableAll As Boolean
        Get
            Return pScreenshot_DisableAll
        End Get
        Set(value As Boolean)
            pScreenshot_DisableAll = value
        End Set
    End Property

    <Browsable(True)>
    <System.ComponentModel.DisplayName("Screenshot Background Color")>
    <System.ComponentModel.Description("Color of the background used for creating the screenshots" & vbCrLf &
                                      "Hintergrundfarbe für die Erzeugung der Screenshots.")>
    <System.ComponentModel.Category("Function-Details")>
    Property Screenshot_BackgroundColor As Drawing.Color
        Get
            ' The initial value is White from the backing field. Unlike the Boolean properties,
            ' this one has no DefaultValue attribute.
            Return pScreenshot_BackgroundColor
        End Get
        Set(value As Drawing.Color)
            pScreenshot_BackgroundColor = value
        End Set
    End Property

    <Browsable(True)>
    <DefaultValue(False)>
    <System.ComponentModel.DisplayName("Screenshot Background Color - global overwrite")>
    <System.ComponentModel.Description("The property 'Screenshot Background Color' should be overwritten in all following screenshots." & vbCrLf &
                                      "Ob die Eigenschaft 'Screenshot Background Color' in allen nachfolgenden Screenshots überschrieben werdens soll.")>
    <System.ComponentModel.Category("Function-Details")>
    Property Screenshot_BackgroundColor_Overwrite As Boolean
        Get
            Return pScreenshot_BackgroundColor_Overwrite
        End Get
        Set(value As Boolean)
            pScreenshot_BackgroundColor_Overwrite = value
        End Set
    End Property

    <Browsable(True)>
    <DefaultValue(False)>
    <System.ComponentModel.DisplayName("Reset overrides after report")>
    <System.ComponentModel.Description("Reset these override-settings to default after the report was created." & vbCrLf &
                                      "Überschreibungseinstellungen zurücksetzen nachdem der Bericht ausgegeben wurde.")>
    <System.ComponentModel.Category("Function-Details")>
    Property OverridesResetAfterReportOutput As Boolean
        Get
            Return pOverridesResetAfterReportOutput
        End Get
        Set(value As Boolean)
            pOverridesResetAfterReportOutput = value
        End Set
    End Property

End Class

''' <summary>
''' Counts Text and MText objects whose content contains SearchText, ignoring case, and buffers a
''' two-row table of counts plus an optional screenshot of the first match. The set of objects
''' searched comes from the selection-set helper call in executeFunction.
''' </summary>
<Serializable()>
Public Class AcScriptObjects_DWGSTRUCTURE_SearchInText
    Inherits TORTERIO.CBox.CBoxBase

    ''' <summary>
    ''' Starts as Nothing; executeFunction refuses to do any drawing work until this holds a
    ''' non-empty string.
    ''' </summary>
    Private pSearchText As String
    Private pReportHeader As String = ""
    Private pReportDesc As String = ""
    Private pReportMaxDetailLines As Integer = 0
    Private pReportScreenshot As Boolean = True
    ''' <summary>
    ''' Assigning Nothing gives the type's default value until the user picks one in the property
    ''' grid.
    ''' </summary>
    Private pReportResultType As CheckResult.ReportResultType = Nothing

    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Textsuche"
            Else
                Return "Textsearch"
            End If

        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return AcScriptItemGroupName & ": " & vbCrLf & "Sucht nach bestimmten Textvorkommen (Text und MText in Modellbereich)"
            Else
                Return AcScriptItemGroupName & ": " & vbCrLf & "Search for specific text (Text as well as MText objects in model-space)"
            End If

        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            Return CBoxGroupName_DWGSTRUCTURE(LanguageCodeAsInt)
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Sucht nach bestimmten Textvorkommen (Text und MText in Modellbereich)"
            Else
                Return "Search for specific text (Text as well as MText objects in model-space)"
            End If

        End Get
    End Property


    Public Overrides Function AcScriptItemDescriptionsLong() As String

        Dim vTxt As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            vTxt = "Diese Funktion ermittelt die Anzahl der Text- und MText-Objekte mit einem bestimmten Suchbegriff (nur Modellbereich)."
            vTxt &= vbCrLf
            vTxt &= vbCrLf & "Diese Funktion sammelt die Prüfergebnisse in einem Protokollbuffer (im Memory), um diese auszugeben, muss die Funktion '" & CBoxGroupName_DWGSTRUCTURE(LanguageCodeAsInt) & " ==> Bericht erstellen/ausgeben (aus Protokollbuffer)' nachfolgend ausgeführt werden."
        Else
            vTxt = "This function counts the number of text as well as mtext objects with a specific search text (model-space only)."
            vTxt &= vbCrLf
            vTxt &= vbCrLf & "This function stores the analyzation results in a protocoll buffer (in memory), to export them into a word-file you have to run function '" & CBoxGroupName_DWGSTRUCTURE(LanguageCodeAsInt) & " ==> Report build/save (from protocoll buffer)' after this module here so you get the DOCX-file created."
        End If

        Return vTxt

    End Function

    Public Overrides Function initAssembly(Path As String) As Boolean
        initAssembly = False
        Try

            initAssembly = True

        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Validation runs first: an empty search text sets the result to False and skips all drawing
    ''' work. Otherwise the lock and transaction are held while objects are read. The transaction is
    ''' committed before the report entry is added, and both the lock and the transaction are
    ''' disposed in Finally whatever happens.
    ''' </summary>
    Public Overrides Function executeFunction(AcadDoc As Document) As Boolean

        executeFunction = True 'init with true, must stay true to document success

        If executeFunction = True AndAlso String.IsNullOrEmpty(pSearchText) Then
            executeFunction = False
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Kein Text als Sichtext angegeben, Funktion abgebrochen.", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            Else
                TORTERIOMessaging.MessageAdd2("No value for searchtext defined, function cancelled.", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End If
        End If

        If executeFunction = True Then

            Dim TrAct As Transaction = Nothing
            Dim lockDoc As DocumentLock = Nothing

            Try

                ' Upper-casing both the search text and each object's text makes the Contains test
                ' case-insensitive. For example, the search "pump" matches "Main PUMP 2".
                Dim SearchTxt As String = pSearchText.ToUpper

                lockDoc = AcadDoc.LockDocument
                TrAct = AcadDoc.Database.TransactionManager.StartTransaction

                'make a dictionary to count the matching objects per type (exported as rows of the analysation)
                Dim ElemTypeCount As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)
                ' Both keys are created up front, so the increments and table rows below never hit
                ' a missing key, and a type with no matches still reports 0.
                ElemTypeCount.Add("MText", 0)
                ElemTypeCount.Add("Text", 0)

                'define screenshot 
                Dim Screenshot As Bitmap = Nothing
                Dim ScreenshotDescription As String = Nothing
                Dim ScreenshotHyperlink As String = Nothing

                'check all mtexts + texts if they contain the search text
                Dim EntTextSelSet As SelectionSet = TORTERIOAcTools.getSelectionSet_ByObjectType(AcadDoc.Editor, "*TEXT", "*", True, False, "")
                ' A Nothing or empty selection leaves both counts at 0; the table is still built
                ' and passed on.
                If EntTextSelSet IsNot Nothing AndAlso EntTextSelSet.GetObjectIds.Length > 0 Then
                    For Each TextID As ObjectId In EntTextSelSet.GetObjectIds
                        ' Invalid or erased ids are skipped before opening, so GetObject is called
                        ' only on live objects.
                        If TextID.IsValid AndAlso TextID.IsErased = False Then

                            Dim TxtObj As DBObject = TrAct.GetObject(TextID, OpenMode.ForRead)

                            ' Matching on the exact runtime type name means subclasses with other
                            ' names fall to Case Else and are not counted, even when they derive
                            ' from DBText or MText.
                            Select Case TxtObj.GetType.Name
                                Case GetType(DBText).Name
                                    Dim DbTxt As DBText = TxtObj
                                    ' Counts objects, not occurrences: a Text that contains the
                                    ' search term twice adds 1.
                                    If DbTxt.TextString.ToUpper.Contains(SearchTxt) Then
                                        ElemTypeCount("Text") += 1

                                        'make a screenshot from the first object we found
                                        If Screenshot Is Nothing AndAlso ReportScreenshot Then
                                            ' Only the first match of either type gets a
                                            ' screenshot; once Screenshot is set, later matches
                                            ' skip this block. The description is the handle in
                                            ' hex, for example handle value 675 becomes "2A3", and
                                            ' the hyperlink points to the same object.
                                            Screenshot = TakeScreenshot(AcadDoc, TxtObj, Nothing, False)
                                            If String.IsNullOrEmpty(ScreenshotDescription) Then
                                                ScreenshotDescription = Hex(TxtObj.Handle.Value)
                                                ScreenshotHyperlink = createHyperLink(TrAct, TxtObj.ObjectId)
                                            End If
                                        End If
                                    End If

                                Case GetType(MText).Name
                                    Dim MTxt As MText = TxtObj
                                    ' MText.Text yields the text without formatting codes, so
                                    ' codes inside the raw contents do not split a match.
                                    If MTxt.Text.ToUpper.Contains(SearchTxt) Then
                                        ElemTypeCount("MText") += 1

                                        'make a screenshot from the first object we found
                                        If Screenshot Is Nothing AndAlso ReportScreenshot Then
                                            Screenshot = TakeScreenshot(AcadDoc, TxtObj, Nothing, False)
                                            If String.IsNullOrEmpty(ScreenshotDescription) Then
                                                ScreenshotDescription = Hex(TxtObj.Handle.Value)
                                                ScreenshotHyperlink = createHyperLink(TrAct, TxtObj.ObjectId)
                                            End If
                                        End If

                                    End If

                                Case Else
                                    'do nothing
                            End Select

                        End If
                    Next
                End If

                Dim DSet As New DataSet
                ' The Count column is typed String, so the Integer counts assigned below are
                ' stored as their text form, for example "3".
                Dim TabData As New DataTable("")
                Dim TabDataColType As DataColumn = TabData.Columns.Add("Type", GetType(System.String))
                Dim TabDataColCount As DataColumn = TabData.Columns.Add("Count", GetType(System.String))
                DSet.Tables.Add(TabData)

                ' Bezeichnung der Spalten einsetzen
                TabDataColCount.Caption = "Count"
                TabDataColType.Caption = "Type"
                ' English captions are set first and replaced for German; the column names "Type"
                ' and "Count" stay fixed, so the row access below works in both languages.
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TabDataColCount.Caption = "Anzahl"
                    TabDataColType.Caption = "Typ"
                End If

                Dim NewTabRow As DataRow

                'create rows (for text + mtext) with the number of found items
                NewTabRow = TabData.NewRow()
                ' Both rows are always added, Text first and then MText, even when a count is 0.
                NewTabRow("Type") = "Text"
                NewTabRow("Count") = ElemTypeCount("Text")
                TabData.Rows.Add(NewTabRow)

                NewTabRow = TabData.NewRow()
                NewTabRow("Type") = "MText"
                NewTabRow("Count") = ElemTypeCount("MText")
                TabData.Rows.Add(NewTabRow)

                Dim AddReport2Buffer As Boolean = False
                ' The found flag passed to AddElement is True only when at least one object
                ' matched; the table itself is passed either way.
                If ElemTypeCount("Text") > 0 OrElse ElemTypeCount("MText") > 0 Then AddReport2Buffer = True

                'add report entry
                Dim cbox_parent = MemberwiseClone()
                ' The transaction is committed before AddElement, so what reaches the buffer is
                ' only data already copied out: the counts, screenshot, description and hyperlink.
                TrAct.Commit()
                ' The screenshot size is passed as a fixed 100 here, while the paper-space module
                ' passes its ReportScreenshotSizePercent setting.
                WriteDoc.AddElement(cbox_parent, AddReport2Buffer, pReportResultType, DSet,
                                    ReportHeader, ReportDesc, ReportMaxDetailLines,
                                    Screenshot, ScreenshotDescription, ScreenshotHyperlink, 100)

                'execute was fine
                executeFunction = True

                'info to start report build
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    ' The message only points the user to the report-build step; nothing is
                    ' written to disk by this module.
                    AcSendMessage("Bitte 'Bericht erstellen/ausgeben' starten, um die Ausgabe in DOCX zu starten.", True, False, True)
                Else
                    AcSendMessage("Please start 'Report build/save' to export the results into a DOCX-file.", True, False, True)
                End If

            Catch ex As Exception
                ' Uses an English prefix in both languages, followed by the localized module name.
                TORTERIOMessaging.MessageAdd2("Error in: " & AcScriptItemName, ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                executeFunction = False
            Finally
                'make sure to dispose the transaction and relase the documentlock
                If TrAct IsNot Nothing Then TrAct.Dispose()
                ' On failure, disposing the uncommitted transaction discards it; the lock is
                ' released last, after the transaction.
                If lockDoc IsNot Nothing Then lockDoc.Dispose()
            End Try
        End If

    End Function


    <Browsable(True)>
    <System.ComponentModel.DisplayName("Searchtext")>
    <System.ComponentModel.Description("Searchtext / Suchtext")>
    <System.ComponentModel.Category("Function-Details")>
    Property SearchText As String
        Get
            ' An empty value is accepted here and rejected only when executeFunction runs.
            Return pSearchText
        End Get
        Set(value As String)
            pSearchText = value
        End Set
    End Property

    <Browsable(True)>
    <System.ComponentModel.DisplayName("Report-Header")>
    <System.ComponentModel.Description("Report Header for this type of check (if empty then function-name will be used)." & vbCrLf &
                                      "Bericht-Überschrift (wenn leer wird Funktions-Name verwendet).")>
    <System.ComponentModel.Category("Function-Details")>
    Property ReportHeader As String
        Get
            Return pReportHeader
        End Get
        Set(value As String)
            pReportHeader = value
        End Set
    End Property
    <Browsable(True)>
    <System.ComponentModel.DisplayName("Report-Description")>
    <System.ComponentModel.Description("Report decsription for this type of check (if empty then function-description will be used)." & vbCrLf &
                                      "Bericht-Überschrift (wenn leer wird Funktions-Beschreibung verwendet).")>
    <System.ComponentModel.Category("Function-Details")>
    Property ReportDesc As String
        Get
            Return pReportDesc
        End Get
        Set(value As String)
            pReportDesc = value
        End Set
    End Property
    <Browsable(True)>
    <System.ComponentModel.DisplayName("Max Number of Lines")>
    <System.ComponentModel.DefaultValue(0)>
    <System.ComponentModel.Description("Maximum number of detail-lines in report, value <= 0 means 'report all lines'." & vbCrLf &
                                      "Maximale Anzahl der auszugebenden Zeilen, Werte <= 0 steht für 'alle Zeilen ausgeben'.")>
    <System.ComponentModel.Category("Function-Details: Report")>
    Public Overridable Property ReportMaxDetailLines As Integer
        Get
            ' Overridable, like ReportScreenshot, so a derived module can replace how the value is
            ' stored or returned.
            Return pReportMaxDetailLines
        End Get
        Set(value As Integer)
            pReportMaxDetailLines = value
        End Set
    End Property
    <Browsable(True)>
    <System.ComponentModel.DisplayName("Screenshot create")>
    <System.ComponentModel.Description("If a screenshot should be created from the first object (if available)." & vbCrLf &
                                       "Bestimmt, ob ein Screenshot vom ersten Element generiert und ausgegeben werden soll.")>
    <System.ComponentModel.Category("Function-Details")>
    Public Overridable Property ReportScreenshot As Boolean
        Get
            ' Defaults to True from the field; when it is False, Screenshot, its description and
            ' its hyperlink all stay Nothing in the report call.
            Return pReportScreenshot
        End Get
        Set(value As Boolean)
            pReportScreenshot = value
        End Set
    End Property
    <Browsable(True)>
    <System.ComponentModel.DisplayName("Report-result-type")>
    <System.ComponentModel.Description("Type of result in Report / Art des Ergebnisses im Bericht")>
    <System.ComponentModel.Category("Function-Details")>
    Property ReportResultType As CheckResult.ReportResultType
        Get
            Return pReportResultType
        End Get
        Set(value As CheckResult.ReportResultType)
            pReportResultType = value
        End Set
    End Property

End Class
