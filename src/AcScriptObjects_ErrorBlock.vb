''' <summary>
'''     This checkfunction checks for name of block and types '(undefined)....'-blocks 
''' </summary>
<Serializable>
Public Class AcScriptObjects_ErrorBlock
    Inherits CBoxBase

#Region "Declarations..."

    ''' <summary>
    ''' Block-name filter handed to getSelectionSet_ByBlockNames in executeFunction; while it is
    ''' Nothing or empty, executeFunction reports a missing 'Blockname-Filter', opens no transaction
    ''' and returns False.
    ''' </summary>
    Dim pBlockName As String = ""
    ''' <summary>
    ''' Attribute tag whose value fills the Description column for each found block reference; rows
    ''' are sorted by this value after Classification.
    ''' </summary>
    Dim pAttDescription As String = ""
    ''' <summary>
    ''' Attribute tag whose value fills the Classification column and is the first sort key; a value
    ''' starting with "(DEFUN " is replaced by MARKER.
    ''' </summary>
    Dim pAttClassification As String = ""
    ''' <summary>
    ''' Shown with the assembly name in the 'not activated' message when IsActivated fails.
    ''' </summary>
    Public Overrides ReadOnly Property TORTERIORegAppName As String = "CBox_Advanced"
    Public Overrides ReadOnly Property TORTERIORegAppID As String = "5930"

#End Region '------ declarations ------

#Region "special report-settings..."

    ''' <summary>
    ''' Header and description are passed unchanged to WriteDoc.AddElement through the ReportHeader
    ''' and ReportDesc properties.
    ''' </summary>
    Dim pReportHeader As String = ""
    Dim pReportDesc As String = ""
    ''' <summary>
    ''' Passed to WriteDoc.AddElement through ReportMaxDetailLines; with the default 0, the property
    ''' description calls for all lines.
    ''' </summary>
    Dim pReportMaxDetailLines As Integer = 0
    ''' <summary>
    ''' Decides whether the DataTable gets a Screenshot column and whether TakeScreenshots is
    ''' called, so both stay in step.
    ''' </summary>
    Dim pReportScreenshot As Boolean = True
    ''' <summary>
    ''' Starts at 20 and can only be replaced by a positive value, because the property setter
    ''' ignores values &lt;= 0.
    ''' </summary>
    Dim pReportScreenshotSizePercent As Integer = 20
    ''' <summary>
    ''' Read directly from this field when the result is handed to WriteDoc.AddElement; the default
    ''' is MarkInsert.
    ''' </summary>
    Dim pReportResultType As CheckResult.ReportResultType = CheckResult.ReportResultType.MarkInsert

#End Region '-----------------------------------------------------------------------

#Region "overrides..."
    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            Return "Errorblock"
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            ' Built from the localized group name, so the text before the colon follows
            ' LanguageCodeAsInt.
            Return AcScriptItemGroupName & ": " & vbCrLf & "Listet alle Blöcke mit dem angegebenen Namen auf."
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            ' Looked up by LanguageCodeAsInt, so the group name matches the active language.
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_DWGSTRUCTURE(LanguageCodeAsInt)
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2022-08-30"
        End Get
    End Property
    ''' <summary>
    ''' Sets no state and does not use Path; the flag is set inside the Try and returns True.
    ''' </summary>
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim bmReturn As Boolean = False

        Try
            'init ok
            bmReturn = True

        Catch ex As Exception
        End Try

        Return bmReturn
    End Function
    ''' <summary>
    ''' Returns False when the module is not activated, when BlockName is empty or when any step
    ''' throws; otherwise True, even if no block was found.
    ''' </summary>
    Public Overrides Function executeFunction(ByVal AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean
        Dim bmReturn As Boolean = True
        Dim bk As AcScriptObjects_ErrorBlock = Me
        Dim myDLL As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
        ' Activation is checked against the executing assembly; when it fails, a localized message
        ' is added and nothing in the drawing is read.
        If bk.IsActivated(myDLL) = True Then

            '-------------------------------------------------------------------------------
            ' parameter-check
            If bmReturn = True AndAlso String.IsNullOrEmpty(pBlockName) Then
                ' Setting the flag here also skips the transaction block below, so an empty filter
                ' never opens the document.
                bmReturn = False
                ' Language is picked by a case-insensitive "DE" prefix of the short language code;
                ' any other code gets English text.
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Kein (gültiger) 'Blockname-Filter' definiert", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgDefault, False, Nothing)
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("No (valid) filter for 'Blockname-Filter' defined", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgDefault, False, Nothing)
                End If
            End If

            If bmReturn = True Then
                ' Both are declared outside the Try so that the Finally block can dispose
                ' whichever of them was created, even after an exception.
                Dim acadTrans As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
                Dim docLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
                Try
                    'Lock document
                    docLock = AcadDoc.LockDocument

                    ' Every GetObject call below runs in this transaction, and objects are only
                    ' opened ForRead.
                    acadTrans = AcadDoc.Database.TransactionManager.StartTransaction()

                    '-------------------------------------------------------------------------------
                    ' Selektion der Blöcke
                    Dim selSet As Autodesk.AutoCAD.EditorInput.SelectionSet = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByBlockNames(AcadDoc.Editor, pBlockName, "", True, False, "")

                    '-------------------------------------------------------------------------------
                    ' Create pseudo-ms-tables:

                    Dim bmDetailsFound As Boolean = False
                    ' Handed to WriteDoc.AddElement as Nothing, because nothing assigns it here.
                    Dim bmTableDetailsPic As System.Drawing.Bitmap = Nothing

                    ' Column order is Description, Classification, optional Screenshot, Coords,
                    ' Handle, Lnk_Handle; the sort step copies whole ItemArrays, so rows keep this
                    ' exact layout.
                    Dim dt As New DataTable
                    Dim dr As DataRow

                    Dim dcDescription As DataColumn = dt.Columns.Add("Description", GetType(String))
                    Dim dcClassification As DataColumn = dt.Columns.Add("Classification", GetType(String))
                    Dim DCScreenshot As DataColumn = Nothing
                    ' The column only exists when screenshots are on; row writes to "Screenshot"
                    ' are guarded by the same flag.
                    If pReportScreenshot Then DCScreenshot = dt.Columns.Add("Screenshot", GetType(System.Drawing.Bitmap))
                    Dim dcCoords As DataColumn = dt.Columns.Add("Coords", GetType(String))

                    Dim dcHandle As DataColumn = dt.Columns.Add("Handle", GetType(String))
                    Dim dcLink As DataColumn = dt.Columns.Add("Lnk_Handle", GetType(String))

                    'Unten die Spalten-Bezeichnungen zuweisen:
                    dcDescription.Caption = "Description"
                    dcClassification.Caption = "Classification"
                    If pReportScreenshot Then DCScreenshot.Caption = "Screenshot"
                    dcCoords.Caption = "Coordinates"
                    dcHandle.Caption = "Handle"
                    dcLink.Caption = "Link"

                    ' Only three captions are translated; Screenshot, Handle and Link keep their
                    ' English captions in German output.
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        dcDescription.Caption = "Beschreibung"
                        dcClassification.Caption = "Einstufung"
                        dcCoords.Caption = "Koordinaten"
                    End If

                    ' When selSet is Nothing, the null-conditional gives Nothing and the If treats
                    ' it as False, so no rows are made and bmDetailsFound stays False.
                    If selSet?.Count > 0 Then
                        Dim selEntities As New List(Of Autodesk.AutoCAD.DatabaseServices.Entity)
                        For Each obId As Autodesk.AutoCAD.DatabaseServices.ObjectId In selSet.GetObjectIds
                            ' Invalid or erased ids are skipped before GetObject, so stale
                            ' selection entries cannot be opened.
                            If obId.IsValid AndAlso Not obId.IsErased Then
                                Dim obj As Autodesk.AutoCAD.DatabaseServices.DBObject = acadTrans.GetObject(obId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                                'check if blockreference
                                If TypeOf obj Is Autodesk.AutoCAD.DatabaseServices.BlockReference Then
                                    ' Only BlockReference objects are collected, so the later cast
                                    ' to BlockReference cannot fail.
                                    selEntities.Add(CType(obj, Autodesk.AutoCAD.DatabaseServices.Entity))
                                End If
                            End If
                        Next

                        ' Stays Nothing when screenshots are off; the ContainsKey check below
                        ' handles that case with a null-conditional.
                        Dim bmScreenshots As Dictionary(Of Autodesk.AutoCAD.DatabaseServices.Entity, System.Drawing.Bitmap) = Nothing

                        ' take screenshots
                        Dim szSize As New System.Drawing.Size(400, 400)
                        Dim clBackground As System.Drawing.Color = System.Drawing.Color.White
                        If ReportScreenshot = True Then
                            ' All collected block references go to TakeScreenshots in one call, at
                            ' a 400x400 size on a white background; the result maps each entity to
                            ' its bitmap.
                            bmScreenshots = CheckBase.TakeScreenshots(AcadDoc, selEntities, szSize, clBackground, False)
                        End If

                        For Each en As Autodesk.AutoCAD.DatabaseServices.Entity In selEntities
                            ' A new row is built for each block reference, so the table holds one
                            ' row per collected reference.
                            Dim myBlkRef As Autodesk.AutoCAD.DatabaseServices.BlockReference = CType(en, Autodesk.AutoCAD.DatabaseServices.BlockReference)
                            dr = dt.NewRow

                            'Beschreibung:
                            dr.Item("Description") = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(acadTrans, myBlkRef.AttributeCollection, pAttDescription)
                            Dim sValue As String = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(acadTrans, myBlkRef.AttributeCollection, pAttClassification)
                            ' The check is case-insensitive: an attribute value "(defun c:test
                            ' ...)" becomes "MARKER", while "Class A" is stored as is.
                            If Not sValue.ToUpper.StartsWith("(DEFUN ") Then
                                dr.Item("Classification") = sValue
                            Else
                                dr.Item("Classification") = "MARKER"
                            End If

                            If ReportScreenshot Then
                                ' If the dictionary is Nothing or has no bitmap for this entity,
                                ' the Screenshot cell is left as DBNull.
                                If bmScreenshots?.ContainsKey(en) Then
                                    dr.Item("Screenshot") = bmScreenshots.Item(en)
                                End If
                            End If

                            ' Precision follows the drawing's LUPREC: with Luprec 3 the format is
                            ' "0.000", so X 12.34567 becomes "12.346".
                            Dim sFormat As String = "0." & StrDup(myBlkRef.Database.Luprec, "0")
                            ' The comma-to-dot replace gives a dot decimal separator even under
                            ' cultures that format with a comma; X and Y are stacked on two lines
                            ' in one cell.
                            dr.Item("Coords") = Format(myBlkRef.Position.X, sFormat).Replace(",", ".") & vbCrLf & Format(myBlkRef.Position.Y, sFormat).Replace(",", ".")

                            ' The handle is written in hexadecimal, so a handle value of 255 shows
                            ' as "FF".
                            dr.Item("Handle") = Hex(en.Handle.Value)
                            dr.Item("Lnk_Handle") = CheckBase.createHyperLink(acadTrans, en.ObjectId)

                            dt.Rows.Add(dr)
                        Next

                        ' Set whenever the selection had entries, even if none of them turned out
                        ' to be a usable block reference.
                        bmDetailsFound = True

                    End If

                    ' Committed once all drawing reads are done; the sorting and report steps
                    ' below only touch the DataTable.
                    acadTrans.Commit()

                    If dt.Rows IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                        ' Sorting works by copying the table, clearing the original rows and
                        ' re-adding the rows in the order returned by Select.
                        Dim dtForCopy As DataTable = dt.Copy
                        dt.Rows.Clear()

                        ' Rows are sorted by Classification, then Description: (B,x), (A,y), (A,a)
                        ' come out as (A,a), (A,y), (B,x).
                        Dim sortedRows() As DataRow = dtForCopy.Select("", "Classification ASC,Description ASC")
                        For Each dRow As DataRow In sortedRows
                            dt.Rows.Add(dRow.ItemArray)
                        Next
                    End If

                    ' The table is wrapped in a DataSet, which is the form WriteDoc.AddElement
                    ' receives it in.
                    Dim myDS As New System.Data.DataSet
                    myDS.Tables.Add(dt)

                    '----------------------------------------------
                    '-  Ausgabe erzeugen

                    WriteDoc.AddElement(Me,
                                        bmDetailsFound,
                                        pReportResultType,
                                        myDS,
                                        ReportHeader,
                                        ReportDesc,
                                        ReportMaxDetailLines,
                                        bmTableDetailsPic,
                                        Nothing, Nothing,
                                        pReportScreenshotSizePercent)

                    ' The result is only stored for the report here, so the user is told to run
                    ' the report build to write the DOCX file.
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Bitte 'Bericht erstellen/ausgeben' starten, um die Ausgabe in DOCX zu starten.", True, False, True)
                    Else
                        TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Please start 'Report build/save' to export the results into a DOCX-file.", True, False, True)
                    End If

                Catch ex As Exception
                    ' Any exception adds an error message with the exception and makes the method
                    ' return False; Finally still disposes the transaction and the lock.
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgDefault, False, Nothing)
                    bmReturn = False
                Finally
                    '                --------------------
                    '                End the transaction
                    '                --------------------

                    If acadTrans IsNot Nothing Then acadTrans.Dispose()

                    'Unlock document
                    If docLock IsNot Nothing Then docLock.Dispose()

                End Try
            End If
        Else
            ' Both variants name the registration app and the executing assembly, so the message
            ' shows which module needs activation.
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Modul nicht aktiviert (" & TORTERIORegAppName & "/" & Reflection.Assembly.GetExecutingAssembly().GetName.Name & ").", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgDefault, False, Nothing)
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Module not activated (" & TORTERIORegAppName & "/" & Reflection.Assembly.GetExecutingAssembly().GetName.Name & ").", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgDefault, False, Nothing)
            End If

            bmReturn = False
        End If

        Return bmReturn
    End Function
#End Region

#Region "getter-/setter..."

    ''' <summary>
    ''' Shown in the property grid; this value is the only input executeFunction requires before
    ''' searching the drawing.
    ''' </summary>
    <ComponentModel.Browsable(True),
 ComponentModel.DisplayName("Blockname"),
 ComponentModel.Description("Blockname / Blockname des Errorblockes"),
 ComponentModel.Category("Function-Details")>
    Public Property BlockName As String
        Get
            Return pBlockName
        End Get
        Set(value As String)
            pBlockName = value
        End Set
    End Property
    ''' <summary>
    ''' Tag name read from each block reference for the Classification column and the first sort
    ''' key.
    ''' </summary>
    <ComponentModel.Browsable(True),
 ComponentModel.DisplayName("Attributname Einstufung"),
 ComponentModel.Description("Attributname / Attributname für die Einstufung"),
 ComponentModel.Category("Function-Details")>
    Public Property AttClassification As String
        Get
            Return pAttClassification
        End Get
        Set(value As String)
            pAttClassification = value
        End Set
    End Property
    ''' <summary>
    ''' Tag name read from each block reference for the Description column and the second sort key.
    ''' </summary>
    <ComponentModel.Browsable(True),
 ComponentModel.DisplayName("Attributname Beschreibung"),
 ComponentModel.Description("Attributname / Attributname für die Beschreibung"),
 ComponentModel.Category("Function-Details")>
    Public Property AttDescription As String
        Get
            Return pAttDescription
        End Get
        Set(value As String)
            pAttDescription = value
        End Set
    End Property

    ''' <summary>
    ''' Passed unchanged to WriteDoc.AddElement as the report header.
    ''' </summary>
    <ComponentModel.Browsable(True),
    ComponentModel.DisplayName("Report-Header"),
    ComponentModel.Description("Report Header for this type of check (if empty then function-name will be used." + vbCrLf + "Bericht-Überschrift (wenn leer wird Funktions-Name verwendet)."),
    ComponentModel.Category("Function-Details")>
    Public Property ReportHeader As String
        Get
            Return pReportHeader
        End Get
        Set(value As String)
            pReportHeader = value
        End Set
    End Property

    ''' <summary>
    ''' Passed unchanged to WriteDoc.AddElement as the report description.
    ''' </summary>
    <ComponentModel.Browsable(True),
    ComponentModel.DisplayName("Report-Description"),
    ComponentModel.Description("Report decsription for this type of check (if empty then function-description will be used." + vbCrLf + "Bericht-Überschrift (wenn leer wird Funktions-Beschreibung verwendet)."),
    ComponentModel.Category("Function-Details")>
    Public Property ReportDesc As String
        Get
            Return pReportDesc
        End Get
        Set(value As String)
            pReportDesc = value
        End Set
    End Property

    ''' <summary>
    ''' Overridable, and executeFunction reads it through the property, so an override changes the
    ''' value given to WriteDoc.AddElement.
    ''' </summary>
    <ComponentModel.Browsable(True),
     ComponentModel.DisplayName("Max Number of Lines"),
     ComponentModel.DefaultValue(0),
     ComponentModel.Description("Maximum number of detail-lines in report, value <= 0 means 'report all lines'." + vbCrLf + "Maximale Anzahl der auszugebenden Zeilen, Werte <= 0 steht für 'alle Zeilen ausgeben'."),
     ComponentModel.Category("Function-Details: Report")>
    Public Overridable Property ReportMaxDetailLines As Integer
        Get
            Return pReportMaxDetailLines
        End Get
        Set(value As Integer)
            pReportMaxDetailLines = value
        End Set
    End Property

    ''' <summary>
    ''' Turns on both the Screenshot column and a TakeScreenshots call for every collected block
    ''' reference.
    ''' </summary>
    <ComponentModel.Browsable(True),
     ComponentModel.DisplayName("Screenshot create"),
     ComponentModel.Description("If a screenshot should be created from the first object (if available)." & vbCrLf & "Bestimmt, ob ein Screenshot vom ersten Element generiert und ausgegeben werden soll."),
     ComponentModel.Category("Function-Details")>
    Public Overridable Property ReportScreenshot As Boolean
        Get
            Return pReportScreenshot
        End Get
        Set(value As Boolean)
            pReportScreenshot = value
        End Set
    End Property
    ''' <summary>
    ''' The setter ignores values &lt;= 0, so setting 0 or -5 keeps the previous percentage;
    ''' executeFunction reads the field directly and bypasses any override of this property.
    ''' </summary>
    <ComponentModel.Browsable(True),
     ComponentModel.DisplayName("Screenshot Size %"),
     ComponentModel.DefaultValue(20),
     ComponentModel.Description("Screenshot Size in percent." & vbCrLf & "Screenshot Größe in %."),
     ComponentModel.Category("Function-Details")>
    Public Overridable Property ReportScreenshotSizePercent As Integer
        Get
            Return pReportScreenshotSizePercent
        End Get
        Set(value As Integer)
            If value > 0 Then pReportScreenshotSizePercent = value
        End Set
    End Property

    ''' <summary>
    ''' Stored in pReportResultType, which executeFunction passes directly to WriteDoc.AddElement.
    ''' </summary>
    <ComponentModel.Browsable(True),
    ComponentModel.DisplayName("Report-result-type"),
    ComponentModel.Description("Type of result in Report / Art des Ergebnisses im Bericht"),
    ComponentModel.Category("Function-Details")>
    Public Property ReportResultType As CheckResult.ReportResultType
        Get
            Return pReportResultType
        End Get
        Set(value As CheckResult.ReportResultType)
            pReportResultType = value
        End Set
    End Property

#End Region
End Class
