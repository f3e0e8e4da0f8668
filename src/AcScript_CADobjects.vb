' Two drawing-structure checks run inside a host base class. One lists layers whose names fit none
' of the allowed patterns. The other reports entities whose color, linetype, lineweight,
' transparency or material is not set by layer. Each check returns German or English names and
' help texts, and its executeFunction checks activation, locks the document, opens a transaction,
' builds a DataSet of findings and hands it to WriteDoc.AddElement. The layer check reads the
' layer table itself; the by-layer check uses inherited list helpers, and its matchesToList judges
' each entity by the PropertyCheck key set through ReportByLayerCheckConverter.
Imports System.ComponentModel
Imports System.Reflection

Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Colors

Imports Acad = Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOStringLib


#Region "AutoCAD-Script: Filters"

''' <summary>
''' regarding CBox-DB: DWG-STRUCTURE
''' 
''' evaluates all layers whose names do not match the filter of allowed layer names
''' </summary>
''' <remarks></remarks>

<Serializable()>
Public Class AcScriptObjects_LayernamesNotMatching
    Inherits TORTERIO.CBox.CBoxBase_EntityList
    ''' <summary>
    ''' Semicolon-separated list of allowed layer-name patterns, matched case-insensitively and with
    ''' the VB Like operator. The default admits layer 0 and DefPoints; its trailing ';' adds an
    ''' empty entry, which matches no named layer.
    ''' </summary>
    Private pLayerFilterAllowed As String = "0;DefPoints;"

    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            ' German text is chosen when the short language code starts with "DE" in any case, and
            ' every other language falls back to English; the same test picks the language
            ' throughout both classes.
            If TORTERIO.CBox.CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return AcScriptItemGroupName & ": " & vbNewLine & "Layernamen, welche nicht zulässig sind"
            Else
                Return AcScriptItemGroupName & ": " & vbNewLine & "Layer-names not matching the filter"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If TORTERIO.CBox.CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return AcScriptItemGroupName & ": " & vbNewLine & "Layernamen, welche nicht zulässig sind"
                'no translation as it is the same
            Else
                Return AcScriptItemGroupName & ": " & vbNewLine & "Layer-names not matching the filter"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Both checks report under the drawing-structure group name, looked up by the integer language
    ''' code.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemGroupName() As String
        Get
            Return TORTERIO.CBoxToolsCAD.CBoxConstants.CBoxGroupName_DWGSTRUCTURE(TORTERIO.CBox.CBoxBase.LanguageCodeAsInt)
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Same title as AcScriptItemName but without the group prefix and line break.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY() As String
        Get
            If TORTERIO.CBox.CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Layernamen, welche nicht zulässig sind"
            Else
                Return "Layer-names not matching the filter"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Builds a multi-line help text; its last paragraph embeds the localized group name so the
    ''' user can find the report function that has to run after this check.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim myRet As String = ""
        If TORTERIO.CBox.CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
            myRet = ("Diese Funktion vergleicht alle Layer in der DWG mit dem Filter der zulässigen Layernamen.")
            myRet = myRet & vbNewLine & "Unzulässige Layernamen werden ausgegeben"
            myRet = myRet & vbNewLine
            myRet = myRet & vbNewLine & "Diese Funktion sammelt die Prüfergebnisse in einem Protokollbuffer (im Memory), um diese auszugeben, muss die Funktion '" & TORTERIO.CBoxToolsCAD.CBoxConstants.CBoxGroupName_DWGSTRUCTURE(TORTERIO.CBox.CBoxBase.LanguageCodeAsInt) & " ==> Bericht erstellen/ausgeben (aus Protokollbuffer)' nachfolgend ausgeführt werden."
        Else
            myRet = ("This function verifies each layer if the name matches with the filter of allowed layer-names.")
            myRet = myRet & vbNewLine & "Each layer not matching will be reported."
            myRet = myRet & vbNewLine
            myRet = myRet & vbNewLine & "This function stores the analyzation results in a protocoll buffer (in memory), to export them into a word-file you have to run function '" & TORTERIO.CBoxToolsCAD.CBoxConstants.CBoxGroupName_DWGSTRUCTURE(TORTERIO.CBox.CBoxBase.LanguageCodeAsInt) & " ==> Report build/save (from protocoll buffer)' after this module here so you get the DOCX-file created."

        End If

        Return myRet
    End Function

    Public Overrides ReadOnly Property DateFunctionIntroduction As String
        Get
            Return "2019-08-08"
        End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2022-08-30"
        End Get
    End Property

    ''' <summary>
    ''' This name also appears in the "module not activated" message of executeFunction.
    ''' </summary>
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

    ''' <summary>
    ''' There is nothing to prepare, so success is reported.
    ''' </summary>
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim RetVal As Boolean = False
        Try

            ' ==> this sub is called once when the Function is selected by user for startup-initialazation of the module
            '      please be aware that this is called for EVERY document the CBox runs on
            '      DO NOT store anything document-related here, use DocProp instead

            'Here nothing to do

            RetVal = True
        Catch ex As System.Exception

        End Try
        Return RetVal
    End Function

    Public Overrides Function executeFunction(ByVal AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean
        ' Cleared when the filter is blank, when evaluation throws, or when the module is not
        ' activated.
        Dim success As Boolean = True 'set to false as soon as an error occures

        'Activation of this tool needed
        If IsActivated([Assembly].GetExecutingAssembly) Then

            'check input settings:
            If pLayerFilterAllowed.Trim.Length = 0 Then
                ' A blank filter stops the check before the drawing is touched: a message is
                ' logged and False is returned.
                If TORTERIO.CBox.CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Kein Layerfilter angegeben", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("No layerfilter defined", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                End If
                success = False
            End If
            If success Then
                'convert semicolon separated list to commaseparated list (format for datahandling)
                Dim myFilterList() As String = pLayerFilterAllowed.Trim.ToUpper.Replace(";", ",").Split(","c).Select(Function(s) s.Trim).ToArray
                Dim myTrAct As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
                Dim myDocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
                Try
                    ' The lock is taken before the transaction, and Finally releases them in
                    ' reverse order: first the transaction, then the lock.
                    myDocLock = AcadDoc.LockDocument()
                    ' Every object below is opened ForRead, so the transaction is never committed;
                    ' disposing it in Finally ends it without changes.
                    myTrAct = AcadDoc.Database.TransactionManager.StartTransaction

                    ' Names of failing layers in their stored case, which is how they appear in
                    ' the report.
                    Dim myNotMatchingLayers As New List(Of String)

                    '==> read drawing information:
                    '  collect all layers
                    Dim myLayersTable As LayerTable = myTrAct.GetObject(AcadDoc.Database.LayerTableId, OpenMode.ForRead)
                    ' Receives the hex handle of each layer while the report rows are written.
                    Dim myHandleNameAct As String = Nothing
                    Dim myHandleNameLinkedAct As String = Nothing

                    '==> analyze each layer
                    'check if layer-name corresponds to filter:
                    For Each myLayerTableRecId As ObjectId In myLayersTable
                        ' Invalid or erased layer records are skipped, so they are never reported.
                        If myLayerTableRecId.IsValid AndAlso Not myLayerTableRecId.IsErased Then
                            Dim myLayerTableRec As LayerTableRecord = myTrAct.GetObject(myLayerTableRecId, OpenMode.ForRead)
                            Dim myLayerNameAct As String = myLayerTableRec.Name
                            ' Uppercased copy used only for matching; the stored name goes to the
                            ' report.
                            Dim myLayerNameCheck As String = myLayerTableRec.Name.ToUpper
                            Dim myFilterMatches As Boolean = False
                            'filter to be checked for fitting:
                            For Each myFilterItem As String In myFilterList
                                ' The exact comparison runs first, then the Like test, so entries
                                ' such as "A-*", "L??" or "[AB]*" work as patterns. Example:
                                ' "A-WALL" Like "A-*" is True. Because '#' and '[' are pattern
                                ' characters for Like, a literal name containing them is matched
                                ' through the exact comparison.
                                If myLayerNameCheck = myFilterItem Then
                                    myFilterMatches = True
                                ElseIf myLayerNameCheck Like myFilterItem Then
                                    myFilterMatches = True
                                End If
                                ' A layer passes as soon as any entry fits, so the remaining
                                ' entries are not tested.
                                If myFilterMatches Then Exit For
                            Next
                            ' No entry fitted, so the layer name is not allowed.
                            If myFilterMatches = False Then
                                'add to list:
                                myNotMatchingLayers.Add(myLayerNameAct)
                            End If
                        End If
                    Next

                    'prepare to store in list/datatable:
                    Dim myReportResultList As New DataSet
                    ' One report row per failing layer, with the string columns Layername, Handle
                    ' and Lnk_Handle.
                    Dim myGridData As New DataTable("")
                    Dim myColumnBaseName As DataColumn = myGridData.Columns.Add("Layername", GetType(String))
                    Dim myColumnHandle As DataColumn = myGridData.Columns.Add("Handle", GetType(String))
                    Dim myColumnLinkedHandle As DataColumn = myGridData.Columns.Add("Lnk_Handle", GetType(String))
                    myColumnBaseName.Caption = "Layername"
                    myReportResultList.Tables.Add(myGridData)

                    ' Tells AddElement whether there are findings; when there are none, the empty
                    ' table is still passed.
                    Dim myAddData As Boolean = (myNotMatchingLayers.Count > 0)
                    For Each myLayerName As String In myNotMatchingLayers
                        Dim myAddDataRow As DataRow = myGridData.NewRow()
                        myAddDataRow.Item("Layername") = myLayerName
                        ' The record is fetched again by name from the same layer table, and its
                        ' handle is written in hex. For example, a handle value of 255 becomes
                        ' "FF". The name was read from this table in this transaction, so the
                        ' lookup finds it.
                        myHandleNameAct = Hex(myLayersTable(myLayerName).Handle.Value)
                        myAddDataRow.Item("Handle") = myHandleNameAct
                        myAddDataRow.Item("Lnk_Handle") = myHandleNameLinkedAct
                        myGridData.Rows.Add(myAddDataRow)
                    Next

                    ' Stores the findings with the inherited header, description and detail-line
                    ' limit for the later report step.
                    WriteDoc.AddElement(Me, myAddData, ReportResultType, myReportResultList, ReportHeader, ReportDesc, ReportMaxDetailLines, Nothing, Nothing, Nothing, 100)

                    ' Reminds the user on the command line that the report step must be started to
                    ' get a DOCX file.
                    If TORTERIO.CBox.CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Bitte 'Bericht erstellen/ausgeben' starten, um die Ausgabe in DOCX zu starten.", True, False, True)
                    Else
                        TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Please start 'Report build/save' to export the results into a DOCX-file.", True, False, True)
                    End If

                    success = True
                Catch ex As System.Exception
                    ' Any failure while reading or collecting is logged together with the
                    ' exception and makes the result False; Finally still releases the transaction
                    ' and the lock.
                    If TORTERIO.CBox.CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Evaluierung ungültiger Layer.", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    Else
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error evaluating invalid layer-names.", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    End If
                    success = False
                Finally
                    ' The transaction is disposed before the lock, matching the reverse of the
                    ' order in which they were acquired.
                    If myTrAct IsNot Nothing Then
                        myTrAct.Dispose()
                        myTrAct = Nothing
                    End If
                    If myDocLock IsNot Nothing Then myDocLock.Dispose()
                End Try
            End If
        Else
            ' Without activation nothing is read; the message names the reg-app name and the
            ' executing assembly.
            If TORTERIO.CBox.CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Modul nicht aktiviert (" & TORTERIORegAppName & "/" & [Assembly].GetExecutingAssembly.GetName.Name & ").", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Module not activated (" & TORTERIORegAppName & "/" & [Assembly].GetExecutingAssembly.GetName.Name & ").", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End If

            success = False
        End If

        Return success
    End Function

    ''' <summary>
    ''' The layer check lists no entities because it reads the layer table directly in
    ''' executeFunction, so this always returns False.
    ''' </summary>
    Public Overrides Function matchesToList(ByRef TrAct As Transaction, ByRef DBEnt As DBObject) As Boolean
        'not needed here, but required by the base class
        Return False
    End Function

    ''' <summary>
    ''' Edited in the property grid through a custom text editor; the value is stored in
    ''' pLayerFilterAllowed, which executeFunction splits on ';' or ','.
    ''' </summary>
    <Browsable(True), Category("Function-Details: Filter Selection"), DisplayName("Layername-Filter"), [Description]("This defines which layernames are allowed (wildchar allowed, multiple names to be separated with ';'). " & vbNewLine & "Layernamen, die zulässing sind (Wildchar zulässig, Mehrfachangaben mit Strichpunkt ';' getrennt)."), Editor(GetType(TORTERIO.CBoxToolsCAD.CBoxTypeConverters.FTextEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property LayerFilterAllowed() As String
        Get
            Return pLayerFilterAllowed
        End Get
        Set(ByVal value As String)
            ' Stored trimmed, so leading or trailing blanks never reach the split.
            pLayerFilterAllowed = value.Trim
        End Set
    End Property

    ''' <summary>
    ''' The inherited entity filters are hidden from the grid, since this check looks only at the
    ''' layer table.
    ''' </summary>
    <Browsable(False)>
    Public Overrides Property LayerFilter As String

    <Browsable(False)>
    Public Overrides Property ObjectTypeFilter As String

    <Browsable(False)>
    Public Overrides Property ModelspaceOnly As Boolean
End Class

''' <summary>
''' regarding CBox-DB: DWG-STRUCTURE
''' 
''' Checks how many objects do NOT comply with "BYLAYER"-rule.
''' </summary>
''' <remarks></remarks>

<Serializable()>
Public Class AcScriptObjects_NotByLayer
    Inherits TORTERIO.CBox.CBoxBase_EntityList

#Region "Properties"
    ''' <summary>
    ''' Key of the property to test: "Color", "Linetype", "Lineweight", "Transparency", "Material"
    ''' or "all", as offered by ReportByLayerCheckConverter. With any other value, matchesToList
    ''' returns False.
    ''' </summary>
    Private pPropertyCheck As String = "all"


#End Region

    ''' <summary>
    ''' The title names all five properties whatever PropertyCheck holds; only the check itself
    ''' narrows down to one property.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            If TORTERIO.CBox.CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return AcScriptItemGroupName & ": " & vbNewLine & "Elemente mit Einstellung nicht ´vonLayer´ (Farbe, Linientyp, Linienstärke, Transparenz, Material)"
            Else
                Return AcScriptItemGroupName & ": " & vbNewLine & "Entities with setting not ´byLayer´ (color, linetype, lineweight, transparency, material)"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If TORTERIO.CBox.CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return AcScriptItemGroupName & ": " & vbNewLine & "Elemente mit Einstellung nicht ´vonLayer´ (Farbe, Linientyp, Linienstärke, Transparenz, Material)"
                'no translation as it is the same
            Else
                Return AcScriptItemGroupName & ": " & vbNewLine & "Entities with setting not ´byLayer´ (color, linetype, lineweight, transparency, material)"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName() As String
        Get
            Return TORTERIO.CBoxToolsCAD.CBoxConstants.CBoxGroupName_DWGSTRUCTURE(TORTERIO.CBox.CBoxBase.LanguageCodeAsInt)
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Same title as AcScriptItemName, without the group prefix and line break.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY() As String
        Get
            If TORTERIO.CBox.CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Elemente mit Einstellung nicht ´vonLayer´ (Farbe, Linientyp, Linienstärke, Transparenz, Material)"
            Else
                Return "Entities with setting not ´byLayer´ (color, linetype, lineweight, transparency, material)"
            End If
        End Get
    End Property

    ''' <summary>
    ''' The help text lists the five checked properties and names the report function of the
    ''' drawing-structure group that must run afterwards.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim myRet As String = ""
        If TORTERIO.CBox.CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
            myRet = ("Diese Funktion ermittelt die Anzahl der Elemente, deren Eigenschaften nicht auf 'vonLayer' gesetzt sind.")
            myRet = myRet & vbNewLine & "Geprüft werden die Eigenschaften Farbe, Linientyp, Linienstärke, Transparenz, Material."
            myRet = myRet & vbNewLine
            myRet = myRet & vbNewLine & "Diese Funktion sammelt die Prüfergebnisse in einem Protokollbuffer (im Memory), um diese auszugeben, muss die Funktion '" & TORTERIO.CBoxToolsCAD.CBoxConstants.CBoxGroupName_DWGSTRUCTURE(TORTERIO.CBox.CBoxBase.LanguageCodeAsInt) & " ==> Bericht erstellen/ausgeben (aus Protokollbuffer)' nachfolgend ausgeführt werden."
        Else
            myRet = ("This function counts the number of objects with properties not set to 'byLayer'.")
            myRet = myRet & vbNewLine & "These properties are checked: color, lineweight, linetype, transparency, material."
            myRet = myRet & vbNewLine
            myRet = myRet & vbNewLine & "This function stores the analyzation results in a protocoll buffer (in memory), to export them into a word-file you have to run function '" & TORTERIO.CBoxToolsCAD.CBoxConstants.CBoxGroupName_DWGSTRUCTURE(TORTERIO.CBox.CBoxBase.LanguageCodeAsInt) & " ==> Report build/save (from protocoll buffer)' after this module here so you get the DOCX-file created."

        End If

        Return myRet
    End Function

    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2020-05-07"
        End Get
    End Property

    ''' <summary>
    ''' There is nothing to prepare, so True is returned.
    ''' </summary>
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim RetVal As Boolean = False
        Try

            ' ==> this sub is called once when the Function is selected by user for startup-initialazation of the module
            '      please be aware that this is called for EVERY document the CBox runs on
            '      DO NOT store anything document-related here, use DocProp instead

            'Here nothing to do

            RetVal = True
        Catch ex As System.Exception

        End Try
        Return RetVal
    End Function


    ''' <summary>
    ''' Pipeline: collect entities, group them, turn the groups into a DataTable, hand the DataSet
    ''' to the report buffer, then commit the transaction.
    ''' </summary>
    Public Overrides Function executeFunction(ByVal AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean
        Dim success As Boolean = True 'set to false as soon as an error occures

        'Activation of this tool needed
        If IsActivated([Assembly].GetExecutingAssembly) Then

            '______memory for local variables
            'define lock and transaction objects
            Dim myDocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
            Dim myTrAct As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing

            Try

                '______prepare 
                myDocLock = AcadDoc.LockDocument()
                ' The transaction is started only after the document lock is held; Finally
                ' releases them in reverse order.
                myTrAct = AcadDoc.Database.TransactionManager.StartTransaction

                ' Stays without tables when there are no entities, no groups or no rows, so
                ' AddElement then receives False as its findings flag.
                Dim myDocReportResList As New DataSet

                '======DEFINITIONS======
                '______get objects
                Dim myEntitiesList As List(Of CBoxBase_EntityList.myCheckItem) = getEntsToList(AcadDoc, myTrAct, "")
                '______analyze objects
                If myEntitiesList IsNot Nothing AndAlso myEntitiesList.Count > 0 Then
                    ' Each stage runs only if the stage before returned a non-empty result.
                    Dim myEntitiesListGrouped As CBoxBase_EntityList.myCheckItemsGrouped = Me.getGroupedList(AcadDoc, myTrAct, myEntitiesList)
                    If myEntitiesListGrouped IsNot Nothing AndAlso myEntitiesListGrouped.GroupCount > 0 Then
                        '______prepare data for export:
                        Dim myEntitiesData As DataTable = Me.createReportDataset(AcadDoc, myTrAct, myEntitiesListGrouped)
                        ' Only a table that has rows is added, so an empty or Nothing table leaves
                        ' the DataSet empty.
                        If myEntitiesData IsNot Nothing AndAlso myEntitiesData.Rows.Count > 0 Then
                            myDocReportResList.Tables.Add(myEntitiesData)
                        End If
                    End If
                End If

                '======REPORT CREATION======
                WriteDoc.AddElement(Me, myDocReportResList.Tables.Count > 0, ReportResultType, myDocReportResList, ReportHeader, ReportDesc, ReportMaxDetailLines, Nothing, Nothing, Nothing, ReportScreenshotSizePercent)

                '______end transaction
                myTrAct.Commit()
                ' Set to Nothing right after the commit so that Finally does not dispose it a
                ' second time. If anything throws before the commit, Finally disposes the
                ' still-open transaction instead.
                myTrAct.Dispose()
                myTrAct = Nothing

                '______set success
                success = True
            Catch ex As System.Exception
                ' Errors from collecting, grouping or reporting are logged together with the
                ' exception, and the method returns False.
                If TORTERIO.CBox.CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Berichterstellung.", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error creating report.", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                End If
                success = False
            Finally
                'close active transaction:
                If myTrAct IsNot Nothing Then
                    myTrAct.Dispose()
                    myTrAct = Nothing
                End If

                '______unlock document
                If myDocLock IsNot Nothing Then myDocLock.Dispose()

            End Try

        Else
            ' Without activation nothing is read; the message names the reg-app name and the
            ' executing assembly.
            If TORTERIO.CBox.CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Modul nicht aktiviert (" & TORTERIORegAppName & "/" & [Assembly].GetExecutingAssembly.GetName.Name & ").", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Module not activated (" & TORTERIORegAppName & "/" & [Assembly].GetExecutingAssembly.GetName.Name & ").", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End If

            success = False
        End If

        Return success
    End Function

    ''' <summary>
    ''' Returns True when the entity breaks the by-layer rule for the selected property. It returns
    ''' False when the entity complies, when the key is unknown, or when the object could not be
    ''' tested.
    ''' </summary>
    Public Overrides Function matchesToList(ByRef TrAct As Transaction, ByRef DBEnt As DBObject) As Boolean
        'check if property has its default setting "byLayer"
        Dim myRet As Boolean = False
        ' If DBEnt is not an Entity, the assignment below throws; the error is logged and False is
        ' returned, so that object is simply not listed.
        Try
            'get object as entity (parent class of all other entities):
            Dim DBEntAct As Entity = DBEnt
            'evaluate properties and set match if needed:
            Select Case PropertyCheck
                ' Compares the color method, so a color set directly (index or true color) counts
                ' as not by layer, and so does ByBlock.
                Case "Color"
                    myRet = (Not DBEntAct.Color.ColorMethod = Autodesk.AutoCAD.Colors.ColorMethod.ByLayer)
                ' The linetype name is compared in uppercase, so "ByLayer" complies, while
                ' "ByBlock" or "Continuous" match.
                Case "Linetype"
                    myRet = (Not DBEntAct.Linetype.ToUpper = "BYLAYER")
                ' The lineweight must be exactly LineWeight.ByLayer; ByBlock, Default or any fixed
                ' weight make the entity match.
                Case "Lineweight"
                    myRet = (Not DBEntAct.LineWeight = Autodesk.AutoCAD.DatabaseServices.LineWeight.ByLayer)
                Case "Transparency"
                    myRet = (DBEntAct.Transparency <> Nothing)
                ' Compared in uppercase like the linetype, so any material other than "ByLayer"
                ' makes the entity match.
                Case "Material"
                    myRet = (Not DBEntAct.Material.ToUpper = "BYLAYER")
                ' The entity matches if any of the five single tests would match. Example: color
                ' ByLayer, lineweight ByLayer and linetype "DASHED" make the AndAlso chain False
                ' at the linetype term, so myRet becomes True and the later terms are not
                ' evaluated.
                Case "all"
                    myRet = Not (DBEntAct.Color.ColorMethod = Autodesk.AutoCAD.Colors.ColorMethod.ByLayer AndAlso DBEntAct.Linetype.ToUpper = "BYLAYER" AndAlso DBEntAct.LineWeight = Autodesk.AutoCAD.DatabaseServices.LineWeight.ByLayer AndAlso Not DBEntAct.Transparency <> Nothing AndAlso DBEntAct.Material.ToUpper = "BYLAYER")
            End Select
        Catch ex As System.Exception
            If TORTERIO.CBox.CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Evaluierung von Element.", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error evaluating entity.", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End If
        End Try
        Return myRet
    End Function

#Region "Properties"

    ''' <summary>
    ''' property to check
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Browsable(True), Category("Function-Details"), DefaultValue("all"), DisplayName("Property to check"), [Description]("Which object property has to be checked if it's 'not byLayer'." & vbNewLine & "Welche Objekteigenschaft auf 'nicht-vonLayer' geprüft werden soll."), TypeConverterAttribute(GetType(ReportByLayerCheckConverter))>
    Public Overridable Property PropertyCheck() As String
        Get
            Return pPropertyCheck
        End Get
        Set(ByVal value As String)
            ' Receives the language-neutral key produced by
            ' ReportByLayerCheckConverter.ConvertFrom, not the label shown in the grid.
            pPropertyCheck = value
        End Set
    End Property

    ''' <summary>
    ''' Lets the property grid show PropertyCheck as a drop-down of localized labels while the
    ''' property itself stores the language-neutral keys.
    ''' </summary>
    Public Class ReportByLayerCheckConverter
        Inherits StringConverter

        ''' <summary>
        ''' Keys tested in matchesToList. Position i here pairs with position i in both label
        ''' arrays, so all three arrays must keep the same order and length.
        ''' </summary>
        Private pValuesToUse() As String = {"Color",
                                            "Linetype",
                                            "Lineweight",
                                            "Transparency",
                                            "Material",
                                            "all"}

        ''' <summary>
        ''' German labels, one per key and in key order.
        ''' </summary>
        Private pValuesToShowDE() As String = {"Farbe",
                                               "Linientyp",
                                               "Linienstärke",
                                               "Transparenz",
                                               "Material",
                                               "alle"}
        ''' <summary>
        ''' English labels, identical to the keys.
        ''' </summary>
        Private pValuesToShowEN() As String = {"Color",
                                               "Linetype",
                                               "Lineweight",
                                               "Transparency",
                                               "Material",
                                               "all"}

        Private pColl As Microsoft.VisualBasic.Collection


        Public Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Exclusive: only the listed values can be chosen, and no free text is accepted.
        ''' </summary>
        Public Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As TypeConverter.StandardValuesCollection
            ' The standard values are the keys; the grid displays each one through ConvertTo.
            Return New TypeConverter.StandardValuesCollection(pValuesToUse)
        End Function

        ''' <summary>
        ''' Maps a label in the current language back to its key. For example, with German active,
        ''' "Linienstärke" sits at index 2 and yields "Lineweight". Only the current language's
        ''' labels are searched, and an unmatched value yields an empty string.
        ''' </summary>
        Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As System.Globalization.CultureInfo, value As Object) As Object
            Dim myValueStore As String = "" 'default value if failing
            Dim myFound As Boolean = False
            Dim myValues() As String = pValuesToShowEN
            If TORTERIO.CBox.CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                myValues = pValuesToShowDE
            End If
            ' The bounds come from the key array, which relies on both label arrays having the
            ' same length.
            For i As Integer = pValuesToUse.GetLowerBound(0) To pValuesToUse.GetUpperBound(0)
                If myValues(i) = CStr(value) Then 'hard if using different lan/versions!!!
                    myValueStore = pValuesToUse(i)
                    myFound = True
                    Exit For
                End If
            Next i

            Return myValueStore
        End Function

        ''' <summary>
        ''' Maps a key to its label. With German active, "Transparency" becomes "Transparenz"; with
        ''' English, the label equals the key. The destinationType is not consulted, a string is
        ''' always returned, and an unknown key yields an empty string.
        ''' </summary>
        Public Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As System.Globalization.CultureInfo, value As Object, destinationType As Type) As Object
            Dim myValueStore As String = "" 'default value if failing
            Dim myFound As Boolean = False
            For i As Integer = pValuesToUse.GetLowerBound(0) To pValuesToUse.GetUpperBound(0)
                If pValuesToUse(i) = CStr(value) Then 'hard if using different lan/versions!!!
                    If TORTERIO.CBox.CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        myValueStore = pValuesToShowDE(i)
                    Else
                        myValueStore = pValuesToShowEN(i)
                    End If
                    myFound = True
                    Exit For
                End If
            Next i

            Return myValueStore
        End Function

    End Class

#End Region

End Class

#End Region
