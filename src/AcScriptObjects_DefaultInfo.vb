' Collects basic file information about the current drawing into a two-column table and adds it to
' the protocol buffer held by WriteDoc. The report module later writes that buffer to DOCX; this
' module writes no file itself and asks the user to run it. executeFunction builds a DataSet with
' one table of Type/Content rows. A saved drawing contributes its name, folder, size, timestamps
' and attributes; otherwise only its name and a note are added. The entity-list settings inherited
' from CBoxBase_EntityList are hidden from the property grid, and matchesToList accepts every
' object.
Imports System.ComponentModel

Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices

Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcConn

<Serializable()> Public Class AcScriptObjects_DefaultInfo
    Inherits CBoxBase_EntityList

    Public Overrides ReadOnly Property AcScriptItemName() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Grundinformationen"
            Else
                Return "Drawing information"
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                ' The description is the group name, a colon and a line break, followed by the
                ' same text as AcScriptItemName_DISPLAY.
                Return AcScriptItemGroupName & ": " & vbCrLf & "01 ReportBasis: Grundinformationen über die aktuelle Zeichnung"
            Else
                Return AcScriptItemGroupName & ": " & vbCrLf & "01 report basics: Drawing information about the current drawing"
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemGroupName() As String
        Get
            ' The group constant is the same one the report module uses, so both modules are
            ' listed in one group.
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_DWGSTRUCTURE(LanguageCodeAsInt)
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemEnabled() As Boolean
        Get
            'Enabled, can be shown and executed
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "01 ReportBasis: Grundinformationen über die aktuelle Zeichnung"
            Else
                Return "01 report basics: Drawing information about the current drawing"
            End If
        End Get
    End Property
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim sRet As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            sRet = "Diese Funktion Überprüft, ob Bemaßungswerte überschrieben wurden (also möglicherweise nicht mit dem gemessenen Wert übereinstimmen)."
            sRet &= vbCrLf
            ' The referenced module name is built from the same group constant, so the text
            ' matches the report module's actual group name.
            sRet &= vbCrLf & "Diese Funktion sammelt die Prüfergebnisse in einem Protokollbuffer (im Memory), um diese auszugeben, muss die Funktion '" & CBoxToolsCAD.CBoxConstants.CBoxGroupName_DWGSTRUCTURE(LanguageCodeAsInt) & " ==> Bericht erstellen/ausgeben (aus Protokollbuffer)' nachfolgend ausgeführt werden."
        Else
            sRet = "This function verifies if dimensions have overwritten values (so the displayed value might differ from the real distance/angle/...)."
            sRet &= vbCrLf
            sRet &= vbCrLf & "This function stores the analyzation results in a protocoll buffer (in memory), to export them into a word-file you have to run function '" & CBoxToolsCAD.CBoxConstants.CBoxGroupName_DWGSTRUCTURE(LanguageCodeAsInt) & " ==> Report build/save (from protocoll buffer)' after this module here so you get the DOCX-file created."
        End If
        Return sRet
    End Function
    Public Overrides ReadOnly Property DateFunctionLastUpdate() As String
        Get
            Return "2020-05-06"
        End Get
    End Property
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        ' The Try only assigns True, so this always returns True and performs no setup.
        Dim bRet As Boolean = False

        Try
            bRet = True
        Catch ex As Exception

        End Try


        Return bRet
    End Function

    ''' <summary>
    ''' Returns True once the table has been handed to WriteDoc. If an exception occurs earlier,
    ''' nothing is added and the method returns False.
    ''' </summary>
    Public Overrides Function executeFunction(ByVal AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean
        Dim success As Boolean = True

        Try

            Dim ds As System.Data.DataSet = Nothing
            Dim dt As System.Data.DataTable = Nothing
            ds = New System.Data.DataSet
            dt = New System.Data.DataTable("")
            ds.Tables.Add(dt)
            ' The column names stay "Type" and "Content"; only the captions below are localized.
            Dim dcType As System.Data.DataColumn = dt.Columns.Add("Type", GetType(String))
            Dim dcContent As System.Data.DataColumn = dt.Columns.Add("Content", GetType(String))
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                dcType.Caption = "Eigenschaft"
                dcContent.Caption = "Wert"
            Else
                dcType.Caption = "Type"
                dcContent.Caption = "Value"
            End If
            Dim bWriteOnlyErrorsInReport As Boolean
            'File properties can only be evaluated if the drawing is saved (and is no template)
            If Not String.IsNullOrEmpty(AcadDoc.Name) AndAlso Not AcadDoc.Name.ToUpper.EndsWith(".DWT") AndAlso Right(AcadDoc.Database.Filename, 4).ToUpper = Right(AcadDoc.Name, 4).ToUpper Then
                Dim sFullNameOfDWG As String = AcadDoc.Name
                ' FileInfo reads the attributes, timestamps and length of the file on disk.
                Dim iFI As New System.IO.FileInfo(sFullNameOfDWG)
                Dim myatt As System.IO.FileAttributes = iFI.Attributes
                Dim mydtCreate As Date = iFI.CreationTime
                Dim mydtRead As Date = iFI.LastAccessTime
                Dim mydtWrite As Date = iFI.LastWriteTime
                ' The size is given in KB, rounded to two decimals. For example, 1500 bytes gives
                ' 1500/1024 = 1.4648, shown as "1.46 KB". CStr uses the current culture, so a
                ' German culture shows "1,46 KB".
                Dim sLength As String = CStr(Math.Round((iFI.Length / 1024), 2)) & " KB"
                Dim sName As String = iFI.Name
                Dim sPath As String = iFI.Directory.FullName
                ' Seven rows are added in a fixed order with localized labels. The Date and
                ' FileAttributes values go into the String-typed Content column.
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    dt.Rows.Add(New Object() {"Name", sName})
                    dt.Rows.Add(New Object() {"Pfad", sPath})
                    dt.Rows.Add(New Object() {"Größe", sLength})
                    dt.Rows.Add(New Object() {"Erstellt", mydtCreate})
                    dt.Rows.Add(New Object() {"Geöffnet", mydtRead})
                    dt.Rows.Add(New Object() {"Gespeichert", mydtWrite})
                    dt.Rows.Add(New Object() {"Attribute", myatt})
                Else
                    dt.Rows.Add(New Object() {"Name", sName})
                    dt.Rows.Add(New Object() {"Path", sPath})
                    dt.Rows.Add(New Object() {"Size", sLength})
                    dt.Rows.Add(New Object() {"Created", mydtCreate})
                    dt.Rows.Add(New Object() {"Read", mydtRead})
                    dt.Rows.Add(New Object() {"Saved", mydtWrite})
                    dt.Rows.Add(New Object() {"Attributes", myatt})
                End If
            Else
                ' For a drawing that counts as unsaved, only two rows are added: the document name
                ' and a note that file properties cannot be read.
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    dt.Rows.Add(New Object() {"Name", AcadDoc.Name})
                    dt.Rows.Add(New Object() {"Dateieigenschaften", "Datei nicht gespeichert, Eigenschaften nicht auswertbar."})
                Else
                    dt.Rows.Add(New Object() {"Name", AcadDoc.Name})
                    dt.Rows.Add(New Object() {"File properties", "File not saved, file properties can not be evaluated."})
                End If
            End If
            bWriteOnlyErrorsInReport = False
            ' Hands the DataSet and this module's report settings to WriteDoc; nothing is written
            ' to disk here. The three Nothing arguments and 100 are passed unchanged.
            WriteDoc.AddElement(Me, _
                                bWriteOnlyErrorsInReport, _
                                ReportResultType, _
                                ds, _
                                ReportHeader, _
                                ReportDesc, _
                                ReportMaxDetailLines, _
                                Nothing, _
                                Nothing, _
                                Nothing, _
                                100)


            success = True

            ' After the table is buffered, the user is told on the command line to run the report
            ' module.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                AcSendMessage("Bitte 'Bericht erstellen/ausgeben' starten, um die Ausgabe in DOCX zu starten.", True, False, True)
            Else
                AcSendMessage("Please start 'Report build/save' to export the results into a DOCX-file.", True, False, True)
            End If
        Catch ex As Exception
            ' Any exception is logged as fatal under the module name, and False is returned.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                MessageAdd2("Fehler aufgetreten in " & AcScriptItemName, ex, MsgTypes.fatal, False, Nothing)
            Else
                MessageAdd2("Error occured in " & AcScriptItemName, ex, MsgTypes.fatal, False, Nothing)
            End If
            success = False
        End Try

        Return success
    End Function

    Public Overrides Function matchesToList(ByRef TrAct As Transaction, ByRef DBEnt As DBObject) As Boolean
        'Add any DBObject in Transaction to List of matching Entities ==> return always TRUE
        Return True
    End Function

    ''' <summary>
    ''' These auto-implemented overrides are hidden from the property grid. They still hold values
    ''' but cannot be edited there.
    ''' </summary>
    <Browsable(False)> _
    Public Overrides Property LayerFilter() As String
    <Browsable(False)> _
    Public Overrides Property ObjectTypeFilter() As String
    <Browsable(False)> _
    Public Overrides Property ModelspaceOnly() As Boolean
    <Browsable(False)> _
    Public Overrides Property ReportGroupBy() As String
    ''' <summary>
    ''' The getter always returns allMessages and the setter discards its value, so AddElement
    ''' always receives allMessages.
    ''' </summary>
    <Browsable(False)> _
    Public Overrides Property ReportResultType() As CheckResult.ReportResultType
        Get
            Return CheckResult.ReportResultType.allMessages
        End Get
        Set(ByVal Value As CheckResult.ReportResultType)
        End Set
    End Property
    ''' <summary>
    ''' Although hidden from the grid, this value is still read in executeFunction and passed to
    ''' AddElement.
    ''' </summary>
    <Browsable(False)> _
    Public Overrides Property ReportMaxDetailLines() As Integer

    <Browsable(False)> _
    Public Overrides Property ReportHandleWithLink() As Boolean

    ''' <summary>
    ''' The screenshot settings are hidden, and executeFunction does not read them.
    ''' </summary>
    <Browsable(False)> _
    Public Overrides Property ReportScreenshot() As Boolean
    <Browsable(False)> _
    Public Overrides Property ReportScreenshotSizePercent() As Integer
    <Browsable(False)> _
    Public Overrides Property ReportScreenshotContrastPercent() As Integer
    <Browsable(False)> _
    Public Overrides Property ReportScreenshotBrightnessPercent() As Integer

End Class
