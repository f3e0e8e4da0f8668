' Inserts a group heading into the report buffer. executeFunction passes a new, empty data set
' with result type GroupHeader and the configured header and description texts to
' WriteDoc.AddElement. The entry therefore carries only text and no drawing data. The output
' appears only after the separate report-build function runs.
Option Explicit On
Option Strict On
Option Infer On
Imports System.ComponentModel
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry


<Serializable()>
Public Class AcScriptObjects_DWGSTRUCTURE_ReportHeader : Inherits CBoxBase

    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            ' The item name puts the group name and a line break before the "03" label, while
            ' AcScriptItemName_DISPLAY returns the label alone.
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return AcScriptItemGroupName & ": " & vbNewLine & "03 Reportbasis: Report Gruppierung"
            Else
                Return AcScriptItemGroupName & ": " & vbNewLine & "03 report basics: Report grouping"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return AcScriptItemGroupName & ": " & vbNewLine & "03 Reportbasis: Report Gruppierung"
            Else
                Return AcScriptItemGroupName & ": " & vbNewLine & "03 report basics: Report grouping"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            ' Returns the same structure group name as the other classes here, chosen by the
            ' numeric language code.
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_DWGSTRUCTURE(CBoxBase.LanguageCodeAsInt)
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "03 Reportbasis: Report Gruppierung"
            Else
                Return "03 report basics: Report grouping"
            End If
        End Get
    End Property

    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim tmpDescription As String = ""
        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
            tmpDescription = "Diese Funktion fügt eine Gruppenüberschrift im Report hinzu."
            tmpDescription &= vbNewLine
            tmpDescription &= vbNewLine & "Diese Funktion sammelt die Prüfergebnisse in einem Protokollbuffer (im Memory), um diese auszugeben, muss die Funktion '" & CBoxToolsCAD.CBoxConstants.CBoxGroupName_DWGSTRUCTURE(CBoxBase.LanguageCodeAsInt) & " ==> Bericht erstellen/ausgeben (aus Protokollbuffer)' nachfolgend ausgeführt werden."
        Else
            tmpDescription = "This function adds a group header in the report."
            tmpDescription &= vbNewLine
            tmpDescription &= vbNewLine & "This function stores the analyzation results in a protocoll buffer (in memory), to export them into a word-file you have to run function '" & CBoxToolsCAD.CBoxConstants.CBoxGroupName_DWGSTRUCTURE(CBoxBase.LanguageCodeAsInt) & " ==> Report build/save (from protocoll buffer)' after this module here so you get the DOCX-file created."
        End If
        Return tmpDescription
    End Function

    Public Overrides ReadOnly Property DateFunctionIntroduction As String
        Get
            Return "2019-08-23"
        End Get
    End Property


    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2022-08-30"
        End Get
    End Property

    ''' <summary>
    ''' No step can throw, so initialization always succeeds.
    ''' </summary>
    Public Overrides Function initAssembly(Path As String) As Boolean
        Dim tmpStatus As Boolean = False

        Try

            tmpStatus = True

        Catch ex As Exception
            'dummy
        End Try

        Return tmpStatus
    End Function

    ''' <summary>
    ''' Any exception from the report buffer is swallowed and reported only through the False
    ''' return, without a message.
    ''' </summary>
    Public Overrides Function executeFunction(AcadDoc As Document) As Boolean
        Dim cStatus As Boolean = True

        Try

            ' The found flag is False and the data set is empty, since a heading has no results of
            ' its own; only the header and description texts are supplied.
            WriteDoc.AddElement(Me, False, CheckResult.ReportResultType.GroupHeader, New DataSet, ReportHeader, ReportDesc)

        Catch ex As Exception
            cStatus = False
        End Try

        Return cStatus
    End Function

    <Browsable(True)>
    <Category("Function-Details")>
    <Description("Report Header for this type of check (if empty then function-name will be used)." & vbNewLine & "Bericht-Überschrift (wenn leer wird Funktions-Name verwendet).")>
    <DisplayName("Report-Header")>
    Public Property ReportHeader As String
        Get
            ' Starts as an empty string and is passed unchanged to WriteDoc.AddElement.
            Return pReportHeader
        End Get
        Set(value As String)
            pReportHeader = value
        End Set
    End Property

    <Browsable(True)>
    <Category("Function-Details")>
    <Description("Report decsription for this type of check (if empty then function-description will be used)." & vbNewLine & "Bericht-Überschrift (wenn leer wird Funktions-Beschreibung verwendet).")>
    <DisplayName("Report-Description")>
    Public Property ReportDesc As String
        Get
            ' Starts as an empty string and is passed unchanged to WriteDoc.AddElement together
            ' with the header.
            Return pReportDesc
        End Get
        Set(value As String)
            pReportDesc = value
        End Set
    End Property

    Private pLayerFilter As String = "*"
    Private pReportHeader As String = ""
    Private pReportDesc As String = ""

End Class
