' Exports the in-memory protocol buffer held by WriteDoc into a Word file (DOCX), as the step that
' follows the check modules that filled the buffer. executeFunction first decides whether a report
' is needed at all: it is needed when the buffer contains errors or when IgnoreIfNoError is off.
' It then resolves and validates the template path and the output name, putting the drawing's path
' in place of the placeholder, and only after both pass does it call WriteDoc.CreateReport. When
' no report is needed, it clears the buffered elements instead. Validation failures are logged as
' fatal messages and make the method return False without writing anything. Whatever the outcome,
' WriteDoc's report overrides are reset afterwards when their reset flag is set.
Imports System.ComponentModel

Imports Autodesk.AutoCAD.DatabaseServices

Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcConn

<Serializable()> Public Class AcScriptObjects_CreateReport
    Inherits CBoxBase

    ''' <summary>
    ''' Parameter to search for in Filename and replace with Drawing name
    ''' </summary>
    ''' <remarks></remarks>
    Dim pFileName_DWGNameReplacement As String = "<<DrawingName>>"

    Public Overrides ReadOnly Property AcScriptItemName() As String
        Get
            ' Any short language code beginning with "DE" in any case gives German text; every
            ' other code falls back to English. All localized members in this module use the same
            ' test.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Bericht erstellen (aus Protokollbuffer)"
            Else
                Return "Report build (from protocoll buffer)"
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                ' The description is the group name, a colon and a line break, followed by the
                ' same text as AcScriptItemName_DISPLAY.
                Return AcScriptItemGroupName & ": " & vbCrLf & "99 Reportbasis: Bericht erstellen-ausgeben (aus Protokollbuffer)"
            Else
                Return AcScriptItemGroupName & ": " & vbCrLf & "99 report basics: Report create-export-show (from protocoll buffer)"
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemGroupName() As String
        Get
            ' The group name comes from the shared constants table, indexed by LanguageCodeAsInt.
            ' The drawing-information module uses the same lookup, so both modules are listed in
            ' the same group.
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
                Return "99 Reportbasis: Bericht erstellen-ausgeben (aus Protokollbuffer)"
            Else
                Return "99 report basics: Report create-export-show (from protocoll buffer)"
            End If
        End Get
    End Property
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim sRet As String = ""
        ' The help text is built line by line, with an empty line after the first sentence.
        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            sRet = "Diese Funktion exportiert den Protokollbuffer (die bisher gesammelten Prüfungsergebnisse) in eine Word-Datei (DOCX)."
            sRet &= vbCrLf
            sRet &= vbCrLf & "Es kann optional eine Vorlage-DOCX angegeben werden, dann wird diese Vorlage zuerst kopiert (samt Einstellungen wie Kopfzeile und Fußzeile) und nachfolgend mit den Berichtsergebnissen ausgefüllt."
            sRet &= vbCrLf & "Für Ereignis-Behandlung (z.B. Prüfung bei Zeichnung öffnen) kann diese Ausgabe deaktiviert werden, wenn keine Fehler aufgetreten sind."
        Else
            sRet = "This function reports the protocoll buffer content (all analyzation results from previous check-functions) into a word-file (DOCX)."
            sRet &= vbCrLf
            sRet &= vbCrLf & "Optional a template file can be chosen, this will be copied (including all settings like footer, header, logo, ...) and then filled with the analysation results."
            sRet &= vbCrLf & "For event handling (e.g. check file content when file is opened) the report creation can be disabled if no error happend in the previous tests during the event."
        End If
        Return sRet
    End Function
    Public Overrides ReadOnly Property DateFunctionLastUpdate() As String
        Get
            Return "2020-05-24"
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
    ''' Returns True when a report was written or when none was needed. Returns False when
    ''' validation fails or an exception is caught. The reset of overrides at the end never changes
    ''' the result.
    ''' </summary>
    Public Overrides Function executeFunction(ByVal AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean
        Dim success As Boolean = True

        Try
            Dim bExec As Boolean = True

            ' The report is skipped only when both conditions hold: the buffer has no errors and
            ' IgnoreIfNoError is True. For example, with no errors and IgnoreIfNoError False, a
            ' report is still written.
            If WriteDoc.ContainsErrors OrElse Not pIgnoreIfNoError Then
                'Test options for valid values before anything else happens
                'Handle template file
                Dim sTemplateFilename As String = pTemplateFilename
                If bExec Then
                    ' A relative template path is resolved against the application's folder here
                    ' on every run. The property keeps the unresolved form, so it is never stored
                    ' resolved.
                    If sTemplateFilename.StartsWith(".") Then
                        'Filename starts with "." means take relative to the folder in which the CBox module resides
                        sTemplateFilename = My.Computer.FileSystem.CombinePath(My.Application.Info.DirectoryPath, sTemplateFilename)
                    End If
                    ' A missing template sets bExec to False. The file-name block and CreateReport
                    ' are then skipped, and only the fatal message remains.
                    If Not My.Computer.FileSystem.FileExists(sTemplateFilename) Then
                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            MessageAdd2("Vorlagendateiname nicht gültig, Datei existiert nicht ('" & sTemplateFilename & "'), Funktion abgebrochen.", Nothing, MsgTypes.fatal, False, Nothing)
                        Else
                            MessageAdd2("Template Filename not valid, file does not exist ('" & sTemplateFilename & "'), function cancelled.", Nothing, MsgTypes.fatal, False, Nothing)
                        End If
                        bExec = False
                    End If
                End If

                Dim sFilename As String = pFileName
                If bExec Then
                    ' The name must end in ".DOCX" in any case. A blank name or any other ending
                    ' goes to the Else branch and cancels the run.
                    If sFilename.Trim.Length > 0 AndAlso sFilename.ToUpper.EndsWith(".DOCX") Then
                        'Replace <<DrawingName>> in Filename with the name of the current dwg
                        If sFilename.ToUpper.StartsWith(pFileName_DWGNameReplacement.ToUpper) Then
                            'Get filename from current drawing and replace <<DrawingName>> with this name
                            Dim sActiveDWG As String = AcadDoc.Name
                            ' The placeholder is only replaced when the drawing exists on disk.
                            ' AcadDoc.Name holds its full path, so the report lands in the
                            ' drawing's folder.
                            If My.Computer.FileSystem.FileExists(sActiveDWG) Then
                                Dim iPos As Integer = sFilename.ToUpper.IndexOf(pFileName_DWGNameReplacement.ToUpper)
                                ' The extra one turns the 0-based IndexOf result into the 1-based
                                ' Mid position just after the placeholder. With iPos 0 and a
                                ' 15-character placeholder, Mid starts at position 16.
                                Dim iLenOrig As Integer = pFileName_DWGNameReplacement.Length + 1
                                ' Drops the last four characters, i.e. the drawing extension. For
                                ' example, "C:\Plans\A1.dwg" becomes "C:\Plans\A1".
                                Dim sDWGNameReplacement As String = Left(sActiveDWG, sActiveDWG.Length - 4)
                                ' Worked example: "<<DrawingName>>.docx" becomes "" &
                                ' "C:\Plans\A1" & ".docx", which gives "C:\Plans\A1.docx".
                                sFilename = Mid(sFilename, 1, iPos) & sDWGNameReplacement & Mid(sFilename, iPos + iLenOrig)
                            End If
                        End If
                        'Placeholder still in Filename (drawing not saved) ==> use a temp-filename
                        If sFilename.ToUpper.Contains(pFileName_DWGNameReplacement.ToUpper) Then
                            ' The placeholder remains when the drawing file does not exist or when
                            ' the placeholder is not at the start of the name. GetTempFileName
                            ' creates a uniquely named .tmp file in the temp folder; that name
                            ' with ".tmp" removed and ".docx" appended becomes the report path.
                            sFilename = My.Computer.FileSystem.GetTempFileName.Replace(".tmp", "") & ".docx"
                        End If
                        'Check the directory exists
                        If Not My.Computer.FileSystem.DirectoryExists(My.Computer.FileSystem.GetFileInfo(sFilename).DirectoryName) Then
                            ' This branch is reached when the folder of the resolved path does not
                            ' exist. A relative name without the placeholder is resolved by
                            ' FileInfo against the current working directory.
                            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                MessageAdd2("Verzeichnis für Report existiert nicht ('" & My.Computer.FileSystem.GetFileInfo(sFilename).DirectoryName & "'), Funktion abgebrochen.", Nothing, MsgTypes.fatal, False, Nothing)
                            Else
                                MessageAdd2("Directory for Report Filename does not exist ('" & My.Computer.FileSystem.GetFileInfo(sFilename).DirectoryName & "'), function cancelled.", Nothing, MsgTypes.fatal, False, Nothing)
                            End If
                            bExec = False
                        End If
                    Else
                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            MessageAdd2("Report Dateiname ungültig ('" & sFilename & "'), Funktion abgebrochen.", Nothing, MsgTypes.fatal, False, Nothing)
                        Else
                            MessageAdd2("Report Filename not valid ('" & sFilename & "'), function cancelled.", Nothing, MsgTypes.fatal, False, Nothing)
                        End If
                        bExec = False
                    End If
                End If

                If bExec Then
                    ' CreateReport receives the resolved template path, not the property value,
                    ' together with the final report path.
                    WriteDoc.CreateReport(sTemplateFilename, sFilename)
                    success = True
                Else
                    success = False
                End If
            Else
                'No error found in former checks ==> no report required and reset prepared elements in protocoll buffer
                ClearReportElements()

                ' The buffered elements were just cleared, so the next run starts with an empty
                ' buffer. The user gets a console message instead of a document.
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    AcSendMessage("CBox Report: Keine Fehler enthalten.", True, False, True)
                Else
                    AcSendMessage("CBox Report: No errors found.", True, False, True)
                End If
                success = True
            End If
        Catch ex As Exception
            ' An exception from any step, including CreateReport, is logged as fatal under the
            ' module name and makes the method return False.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                MessageAdd2("Fehler aufgetreten in " & AcScriptItemName, ex, MsgTypes.fatal, False, Nothing)
            Else
                MessageAdd2("Error occured in " & AcScriptItemName, ex, MsgTypes.fatal, False, Nothing)
            End If
            success = False
        End Try

        Try
            'Check if the DoReset-Flag is set, and so reset all report local settings
            If WriteDoc.Overrides_ResetOverridesAfterReport Then
                WriteDoc.resetOverrides()
            End If
        Catch ex As Exception

        End Try

        Return success
    End Function

    ''' <summary>
    ''' The initializer yields "&lt;&lt;DrawingName&gt;&gt;.docx", matching the DefaultValue
    ''' attribute, so the property grid treats it as the default value.
    ''' </summary>
    Private pFileName As String = pFileName_DWGNameReplacement & ".docx"
    <Browsable(True), _
      DefaultValue("<<DrawingName>>.docx"), _
      DisplayName("FileName (to save the report to)"), _
      Description("Name of report file." & vbCrLf & "If '<<DrawingName>>' is part of this value the destination file will automatically be created into the same folder as the drawing and the name of the drawing will be used as replacement to '<<DrawingName>>'." & vbCrLf & "Name der Reportdatei (DOCX). Wenn '<<DrawingName>>' Teil des Dateinamens ist, dann wird dieser Teil durch den Namen der DWG-Datei ersetzt, aus der heraus exportiert wird und die Datei wird in den Ordner abgelegt, in welcher auch die DWG-Datei gespeichert ist."), _
     Category("Function-Details"), _
     Editor(GetType(CBoxToolsCAD.CBoxTypeConverters.FileSelectTypeEditor_DOCX_CREATE), _
            GetType(System.Drawing.Design.UITypeEditor))>
    Public Property ReportFileName() As String
        Get
            Return pFileName
        End Get
        Set(ByVal Value As String)
            ' Invalid input only shows a message box. The previous value stays and no exception is
            ' raised.
            If Value.Trim.Length = 0 Then
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Wert für 'Filenname' leer, ein Name muss angegeben sein.")
                Else
                    MsgBox("Value for 'Filenname' empty, not allowed.")
                End If
            Else
                ' Only the "DOCX" ending is checked here, without the dot. executeFunction
                ' requires ".DOCX", so a name such as "reportdocx" passes here but is rejected at
                ' run time.
                If Not Value.ToUpper.EndsWith("DOCX") Then
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        MsgBox("Wert für 'Filenname' ungültig, Dateityp/-extension muss '.docx' sein.")
                    Else
                        MsgBox("Value for 'Filenname' Not valid, extension has to be '.docx'.")
                    End If
                Else
                    pFileName = Value
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' The default is relative and is resolved against the application's folder, both when it is
    ''' set and when the report is created.
    ''' </summary>
    Private pTemplateFilename As String = "..\CBox_Tutorial_Vorlage.docx"
    <Browsable(True), _
      DefaultValue("..\CBox_Tutorial_Vorlage.docx"), _
      DisplayName("Template filename"), _
      Description("Name of template, this file has all predefined header and footer and is used to create the report." & vbCrLf & "Vorlagendateiname für Bericht, diese Vorlage wird kopiert und nachfolgend ausgefüllt."), _
     Category("Function-Details"), _
     Editor(GetType(CBoxToolsCAD.CBoxTypeConverters.FileSelectTypeEditor_DOCX_OPEN), _
            GetType(System.Drawing.Design.UITypeEditor))>
    Public Property TemplateFileName() As String
        Get
            Return pTemplateFilename
        End Get
        Set(ByVal Value As String)
            Dim sTemplateName As String = ""
            ' A name starting with "." is checked after resolving it against the application's
            ' folder, but it is stored unresolved. executeFunction resolves it again in the same
            ' way.
            If Value.StartsWith(".") Then
                'Filename starts with "." means take relative to the folder in which the CBox module resides
                sTemplateName = My.Computer.FileSystem.CombinePath(My.Application.Info.DirectoryPath, Value)
                If Not My.Computer.FileSystem.FileExists(sTemplateName) Then
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        MsgBox("Wert für 'Template file' ungültig, Datei existiert nicht '" & sTemplateName & "'.")
                    Else
                        MsgBox("Value for 'Template file' invalid, file does not exist '" & sTemplateName & "'.")
                    End If
                Else
                    pTemplateFilename = Value
                End If
            Else
                ' Any other path is checked exactly as given, so it is relative to the current
                ' working directory if it is not absolute.
                If Not My.Computer.FileSystem.FileExists(Value) Then
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        MsgBox("Wert für 'Template file' ungültig, Datei existiert nicht.")
                    Else
                        MsgBox("Value for 'Template file' invalid, file does not exist.")
                    End If
                Else
                    pTemplateFilename = Value
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' The default is False, so a report is produced even when the previous checks found no errors.
    ''' </summary>
    Private pIgnoreIfNoError As Boolean = False
    <Browsable(True), _
      DefaultValue(False), _
      DisplayName("Ignore if no error"), _
      Description("If TRUE then the report result will not be presented, if no error occured in the previous checks." & vbCrLf & "Wenn TRUE wird der Report nicht angezeigt, wenn in den vorhergehenden Tests keine Fehler aufgetreten sind."), _
     Category("Function-Details")> _
    Public Property IgnoreIfNoError() As Boolean
        Get
            Return pIgnoreIfNoError
        End Get
        Set(ByVal Value As Boolean)
            pIgnoreIfNoError = Value
        End Set
    End Property
    
End Class
