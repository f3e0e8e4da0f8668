Imports System.IO
Imports Autodesk.AutoCAD.ApplicationServices
Imports TORTERIO.CBox
Imports TORTERIO.TORTERIOTools

' The checks share one report buffer and message list, so the tests run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drawings for the tests: DXF text written to a temporary file and opened in the CAD stand-in,
''' as the start does.
''' </summary>
Friend Module TestDrawing

    ''' <summary>Opens DXF text as the active document. Pass only the entity records for an
    ''' ENTITIES-only drawing, or a whole file (starting with "0\nSECTION").</summary>
    Function Open(dxfText As String, Optional fileName As String = Nothing) As Document
        Dim text As String = dxfText.Trim().Replace(vbCrLf, vbLf)
        If Not text.StartsWith("0" & vbLf & "SECTION") Then
            text = "0" & vbLf & "SECTION" & vbLf & "2" & vbLf & "ENTITIES" & vbLf & text & vbLf & "0" & vbLf & "ENDSEC"
        End If
        If Not text.EndsWith("EOF") Then text &= vbLf & "0" & vbLf & "EOF"
        Dim folder As String = Path.Combine(Path.GetTempPath(), "cboxtests_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim dxfPath As String = Path.Combine(folder, If(fileName, "drawing.dxf"))
        File.WriteAllText(dxfPath, text.Replace(vbLf, vbCrLf))
        Reset()
        Return Core.Application.DocumentManager.Open(dxfPath)
    End Function

    ''' <summary>DXF records from a compact form: "0|LINE|8|WALL|10|0|20|0|11|5|21|0" (pairs split by |).</summary>
    Function Dxf(ParamArray records As String()) As String
        Return String.Join(vbLf, records.SelectMany(Function(r) r.Split("|"c)))
    End Function

    ''' <summary>Records the module's activation, as a granted answer of the licence server would.</summary>
    Sub Grant(check As CBoxBase)
        CBoxBase.RecordActivation(check.TORTERIORegAppName, check.TORTERIORegAppID)
    End Sub

    ''' <summary>Empties the report buffer, the message list and the recorded activations; the tests run in English.</summary>
    Sub Reset()
        Dim activations = GetType(CBoxBase).GetField("pActivations", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        CType(activations.GetValue(Nothing), HashSet(Of String)).Clear()
        CBoxBase.LanguageCodeShort = "EN"
        CBoxBase.ClearReportElements()
        TORTERIOMessaging.Messages.Clear()
    End Sub

    ''' <summary>Rows of the first table that the last buffered element holds.</summary>
    Function LastTable() As DataTable
        Dim data As DataSet = WriteDoc.Elements.Last().Data
        Return If(data.Tables.Count > 0, data.Tables(0), Nothing)
    End Function

    ''' <summary>The rows of the last report table, the given columns joined by "|".</summary>
    Function Rows(ParamArray columns As String()) As String()
        Dim table = LastTable()
        If table Is Nothing Then Return {}
        Return table.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", columns.Select(Function(c) r(c).ToString))).ToArray()
    End Function

    ''' <summary>Runs the check with the console captured; returns what it wrote to the command line.</summary>
    Function RunQuiet(check As CBoxBase, doc As Document, ByRef result As Boolean) As String
        Dim saved = Console.Out, text As New StringWriter
        Console.SetOut(text)
        Try
            result = check.executeFunction(doc)
        Finally
            Console.SetOut(saved)
        End Try
        Return text.ToString
    End Function

End Module
