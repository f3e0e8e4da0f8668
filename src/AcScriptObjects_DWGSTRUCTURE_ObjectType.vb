' Counts the objects of a drawing per DXF class name and writes the counts as a two-column table
' into the report buffer. executeFunction normalizes the object-type and layer patterns and
' obtains a selection set from getSelectionSet_ByObjectType. It tallies the valid, non-erased ids
' in a sorted dictionary and turns each entry into one row. The table is passed to
' WriteDoc.AddElement, and the user is told to run the report-build function afterwards, since
' this step only fills the in-memory buffer. The filter properties replace blank input by "*", and
' the class flags itself as outdated.
Option Explicit On
Option Infer On
Imports System.ComponentModel
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOStringLib.TORTERIOStringTools

<Serializable()>
Public Class AcScriptObjects_DWGSTRUCTURE_ObjectType : Inherits CBoxBase

    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            ' Upper-casing the short language code makes "de" and "DE" select the German texts;
            ' any other code selects English.
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Elemente je Objekttyp (outdated)"
            Else
                Return "Number of objecttypes (outdated)"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return AcScriptItemGroupName & ": " & vbNewLine & "Elemente je Objekttyp (outdated)"
            Else
                Return AcScriptItemGroupName & ": " & vbNewLine & "Number of objettypes (optional model-space only) (outdated)"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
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
                Return "Elemente je Objekttyp (outdated)"
            Else
                Return "Number of objettypes (outdated)"
            End If
        End Get
    End Property

    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim tmpDescription As String = ""
        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
            tmpDescription = "Ersetzt durch 'Elemente gruppiert nach Layer und/oder nach Objekttyp'."
            tmpDescription &= vbNewLine & "Diese Funktion ermittelt die Anzahl der vorkommenden Objekttypen (wahlweise gesamte DWG oder nur Modellbereich)."
            tmpDescription &= vbNewLine
            tmpDescription &= vbNewLine & "Diese Funktion sammelt die Prüfergebnisse in einem Protokollbuffer (im Memory), um diese auszugeben, muss die Funktion '" & CBoxToolsCAD.CBoxConstants.CBoxGroupName_DWGSTRUCTURE(CBoxBase.LanguageCodeAsInt) & " ==> Bericht erstellen/ausgeben (aus Protokollbuffer)' nachfolgend ausgeführt werden."
        Else
            tmpDescription = "Replaced by 'Entities grouped by layer and/or by object type'"
            tmpDescription &= vbNewLine & "This function counts the number of different types of objects (whole drawing or model-space only)."
            tmpDescription &= vbNewLine
            tmpDescription &= vbNewLine & "This function stores the analyzation results in a protocoll buffer (in memory), to export them into a word-file you have to run function '" & CBoxToolsCAD.CBoxConstants.CBoxGroupName_DWGSTRUCTURE(CBoxBase.LanguageCodeAsInt) & " ==> Report build/save (from protocoll buffer)' after this module here so you get the DOCX-file created."
        End If
        Return tmpDescription
    End Function

    ''' <summary>
    ''' Marks the function as outdated; the flag is read-only and hidden from the property grid.
    ''' </summary>
    <Browsable(False)>
    Public Overrides ReadOnly Property isOutdated As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Contains nothing that can throw, so it always returns True.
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
    ''' Returns True once the table has been handed to the report buffer, even when no object
    ''' matched; only an exception from selection or reporting yields False with a message.
    ''' </summary>
    Public Overrides Function executeFunction(AcadDoc As Document) As Boolean
        Dim cStatus As Boolean = True

        Try

            ' Users separate patterns with ';', while the selection helper receives them with ',';
            ' for example "*LINE*;INSERT" becomes "*LINE*,INSERT", the comma form AutoCAD wildcard
            ' patterns use for alternatives.
            Dim tmpObjType As String = pObjectTypes.Replace(";", ",")
            Dim tmpLayerNameFilter As String = pLayerNameFilter.Replace(";", ",")

            ' The sorted dictionary keeps entries in key order of the DXF names, so the rows come
            ' out in the same order regardless of the order of the ids.
            Dim tmpSortDic As New SortedDictionary(Of String, Integer)

            Dim AcadSS As SelectionSet = getSelectionSet_ByObjectType(AcadDoc.Editor, tmpObjType, tmpLayerNameFilter, pModelSpaceOnly)
            If AcadSS IsNot Nothing AndAlso AcadSS.GetObjectIds.Length > 0 Then
                For Each AcObjId As ObjectId In AcadSS.GetObjectIds
                    ' Ids that are invalid or already erased are skipped and add to no count.
                    If AcObjId.IsValid AndAlso AcObjId.IsErased = False Then
                        ' The key is the DXF name of the object's runtime class, such as LINE or
                        ' INSERT, so objects of one class are counted together whatever their
                        ' layer.
                        Dim tmpKey As String = AcObjId.ObjectClass.DxfName
                        ' Example: three lines and one insert give the entries INSERT=1 and
                        ' LINE=3.
                        If tmpSortDic.ContainsKey(tmpKey) Then
                            tmpSortDic(tmpKey) += 1
                        Else
                            tmpSortDic.Add(tmpKey, 1)
                        End If
                    End If
                Next
            End If

            Dim DsReport As New DataSet
            ' The table is added before any rows are filled, so the data set always holds exactly
            ' one table, even when nothing was counted.
            Dim DtReport As New DataTable("")
            DsReport.Tables.Add(DtReport)

            ' Column names depend on the language, and the row loop repeats the same test to pick
            ' matching names; both must take the same branch, otherwise the row assignment would
            ' refer to a column that does not exist.
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                DtReport.Columns.Add("Typ", GetType(String))
                DtReport.Columns.Add("Anzahl", GetType(String))
            Else
                DtReport.Columns.Add("Type", GetType(String))
                DtReport.Columns.Add("Count", GetType(String))
            End If

            For Each tmpObjTypeCount In tmpSortDic
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    Dim DrReportDetail As DataRow = Nothing
                    DrReportDetail = DtReport.NewRow
                    DrReportDetail("Typ") = tmpObjTypeCount.Key
                    ' The integer count goes into a String column, so it is stored as text, e.g. 3
                    ' becomes "3".
                    DrReportDetail("Anzahl") = tmpObjTypeCount.Value
                    DtReport.Rows.Add(DrReportDetail)
                Else
                    Dim DrReportDetail As DataRow = Nothing
                    DrReportDetail = DtReport.NewRow
                    DrReportDetail("Type") = tmpObjTypeCount.Key
                    DrReportDetail("Count") = tmpObjTypeCount.Value
                    DtReport.Rows.Add(DrReportDetail)
                End If
            Next

            ' Any counted type marks the element as found.
            Dim tmpFoundAny As Boolean = (tmpSortDic.Count > 0)
            ' The found flag and the configured result type travel with the table;
            ' pReportResultType stays Unknown until the user picks another value.
            WriteDoc.AddElement(Me, tmpFoundAny, pReportResultType, DsReport, ReportHeader, ReportDesc, ReportMaxDetailLines)

            cStatus = True

            ' The notice is sent after every successful run because the DOCX output is produced
            ' only by the separate report-build function.
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOAcConn.AcSendMessage("Bitte 'Bericht erstellen/ausgeben' starten, um die Ausgabe in DOCX zu starten.")
            Else
                TORTERIOAcConn.AcSendMessage("Please start 'Report build/save' to export the results into a DOCX-file.")
            End If

        Catch ex As Exception
            ' The message carries the function name in the current language together with the
            ' exception.
            MessageAdd2("Error in " & AcScriptItemName, ex)
            cStatus = False
        End Try


        Return cStatus
    End Function

    <Browsable(True)>
    <DefaultValue("*")>
    <Category("Function-Details")>
    <Description("Name of Objecttype, multiple object-types have to be separated by ';', wildchar allowed (e.g. *LINE*,*POLYL*;INSERT)." & vbNewLine & "Name des Objekttyps, Mehrfachangaben mit ';' trennen, Wildchar zulässig (z.B.. *LINE*,*POLYL*;INSERT).")>
    <DisplayName("Object-Types")>
    Public Property ObjectTypes As String

        Get
            Return pObjectTypes
        End Get
        Set(value As String)
            ' The setter calls Trim on the value, so it expects a non-null string; blank or
            ' whitespace input is stored as "*", which matches every type.
            If value.Trim.Length = 0 Then
                pObjectTypes = "*"
            Else
                pObjectTypes = value
            End If
        End Set
    End Property

    <Browsable(True)>
    <DefaultValue("*")>
    <Category("Function-Details")>
    <Description("Name of Layer, multiple layer names have to be separated by ';', wildchar allowed." & vbNewLine & "Name des Layers, Mehrfachangaben mit ';' trennen, Wildchar zulässig.")>
    <DisplayName("Layername-Filter")>
    Public Property LayerNameFilter As String
        Get
            Return pLayerNameFilter
        End Get
        Set(value As String)
            ' Same rule as ObjectTypes: blank input becomes "*", matching every layer.
            If value.Trim.Length = 0 Then
                pLayerNameFilter = "*"
            Else
                pLayerNameFilter = value
            End If
        End Set
    End Property

    <Browsable(True)>
    <DefaultValue(True)>
    <Category("Function-Details")>
    <Description("Only objects in model-space" & vbNewLine & "Nur Objekte im Modellbereich")>
    <DisplayName("Modelspace only")>
    Public Property ModelspaceOnly As Boolean
        Get
            Return pModelSpaceOnly
        End Get
        Set(value As Boolean)
            ' Passed unchanged to the selection helper as its model-space flag.
            pModelSpaceOnly = value
        End Set
    End Property

    <Browsable(True)>
    <Category("Function-Details")>
    <Description("Report Header for this type of check (if empty then function-name will be used)." & vbNewLine & "Bericht-Überschrift (wenn leer wird Funktions-Name verwendet).")>
    <DisplayName("Report-Header")>
    Public Property ReportHeader As String
        Get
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
            Return pReportDesc
        End Get
        Set(value As String)
            pReportDesc = value
        End Set
    End Property

    <Browsable(True)>
    <Category("Function-Details: Report")>
    <Description("Maximum number of detail-lines in report, value <= 0 means 'report all lines'." & vbNewLine & "Maximale Anzahl der auszugebenden Zeilen, Werte <= 0 steht für 'alle Zeilen ausgeben'.")>
    <DisplayName("Max Number of Lines")>
    <DefaultValue(0)>
    Public Overridable Property ReportMaxDetailLines As Integer
        Get
            Return pReportMaxDetailLines
        End Get
        Set(value As Integer)
            pReportMaxDetailLines = value
        End Set
    End Property

    <Browsable(False)>
    <Category("Function-Details")>
    <Description("If a screenshot should be created from the first object (if available)." & vbNewLine & "Bestimmt, ob ein Screenshot vom ersten Element generiert und ausgegeben werden soll.")>
    <DisplayName("Screenshot create")>
    Public Overridable Property ReportScreenshot As Boolean
        Get
            Return pReportScreenshot
        End Get
        Set(value As Boolean)
            pReportScreenshot = value
        End Set
    End Property

    <Browsable(True)>
    <Category("Function-Details")>
    <Description("Type of result in Report / Art des Ergebnisses im Bericht")>
    <DisplayName("Report-result-type")>
    Public Property ReportResultType As CheckResult.ReportResultType

        Get
            Return pReportResultType
        End Get
        Set(value As CheckResult.ReportResultType)
            pReportResultType = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults: model space only, all types, all layers, no detail-line limit and result type
    ''' Unknown.
    ''' </summary>
    Private pModelSpaceOnly As Boolean = True
    Private pObjectTypes As String = "*"
    Private pLayerNameFilter As String = "*"
    Private pReportHeader As String = ""
    Private pReportDesc As String = ""
    Private pReportMaxDetailLines As Integer = 0
    Private pReportScreenshot As Boolean = False
    Private pReportResultType As CheckResult.ReportResultType = CheckResult.ReportResultType.Unknown

End Class
