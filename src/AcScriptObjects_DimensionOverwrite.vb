' Reports dimension entities whose displayed text has been replaced by fixed text, so the shown
' value may differ from the measured geometry. executeFunction locks the document, opens one
' transaction and hands it to three inherited stages in turn: collecting entities, grouping them
' and building a report table. Each stage runs only when the previous one returned something
' non-empty. matchesToList is the per-object test for a finding, and ObjectTypeFilter supplies a
' fixed dimension type pattern. The result always goes to WriteDoc.AddElement, flagged by whether
' a table was produced, and the lock and transaction are released on every path.
Imports TORTERIO.TORTERIOTools
Imports TORTERIOAcadDwg
Imports TORTERIOAcadDwg.TORTERIOAcadDwgTool


Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Imports System.Math
Imports Autodesk.AutoCAD.EditorInput
Imports System.IO
Imports System.Reflection


<Serializable()> Public Class AcScriptObjects_DimensionOverwrite
    Inherits TORTERIO.CBox.CBoxBase_EntityList

    Public Overrides ReadOnly Property AcScriptItemName() As String
        Get
            ' Language is chosen by prefix: a short code of "de" or "DE" becomes "DE" after
            ' ToUpper and selects German, while any other code, including an empty one, falls
            ' through to English.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Elemente Bemaßungen überschrieben"
            Else
                Return "Entities Dimensions overwritten"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return AcScriptItemGroupName & ": " & vbNewLine &
                        "Bemaßungen auf Überschreibung prüfen, ob Bemaßungswerte überschrieben wurden (also möglicherweise nicht mit dem gemessenen Wert übereinstimmen)."
            Else
                Return AcScriptItemGroupName & ": " & vbNewLine &
                        "Dimensions check for overwritten, verifies if dimensions have overwritten values (so the displayed value might differ from the real distance/angle/...).'"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName() As String
        Get
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_DWGSTRUCTURE(CBoxBase.LanguageCodeAsInt)
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemEnabled() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Elemente Bemaßungen überschrieben"
            Else
                Return "Entities Dimensions overwritten"
            End If
        End Get

    End Property

    ''' <summary>
    ''' Two paragraphs separated by a blank line; the second embeds the group name so the user can
    ''' find the report-building function that must run later, because results only stay in memory
    ''' until then.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim ret As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            ret = "Diese Funktion Überprüft, ob Bemaßungswerte überschrieben wurden (also möglicherweise nicht mit dem gemessenen Wert übereinstimmen)."
            ret = ret & vbNewLine
            ret = ret & vbNewLine & "Diese Funktion sammelt die Prüfergebnisse in einem Protokollbuffer (im Memory), um diese auszugeben, muss die Funktion '" &
                    CBoxToolsCAD.CBoxConstants.CBoxGroupName_DWGSTRUCTURE(CBoxBase.LanguageCodeAsInt) & " ==> Bericht erstellen/ausgeben (aus Protokollbuffer)' nachfolgend ausgeführt werden."
        Else
            ret = "This function verifies if dimensions have overwritten values (so the displayed value might differ from the real distance/angle/...)."
            ret = ret & vbNewLine
            ret = ret & vbNewLine & "This function stores the analyzation results in a protocoll buffer (in memory), to export them into a word-file you have to run function '" &
                    CBoxToolsCAD.CBoxConstants.CBoxGroupName_DWGSTRUCTURE(CBoxBase.LanguageCodeAsInt) & " ==> Report build/save (from protocoll buffer)' after this module here so you get the DOCX-file created."
        End If
        Return ret
    End Function

    ''' <summary>
    ''' No setup is done; the Try holds only the assignment, so every call returns True.
    ''' </summary>
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean

        Dim ret As Boolean = False

        Try

            ret = True

        Catch ex As Exception

        End Try

        Return ret
    End Function

    Public Overrides Function executeFunction(ByVal AcadDoc As Document) As Boolean
        Dim blnret As Boolean = True

        ' When activation fails, nothing is read from the drawing; a warning naming the registered
        ' application and this assembly is logged and False is returned.
        If IsActivated(Assembly.GetExecutingAssembly) Then
            ' get transaction
            Dim TrAct As Transaction = Nothing
            Dim DocLock As DocumentLock = Nothing

            Try
                ' lock the document
                DocLock = AcadDoc.LockDocument()

                ' start transaction
                TrAct = AcadDoc.Database.TransactionManager.StartTransaction()

                ' Stays empty when any stage below yields nothing, and that emptiness is what the
                ' flag passed to AddElement reports.
                Dim dsReport As New DataSet

                ' A null or empty list skips grouping and table creation entirely.
                Dim cList As List(Of myCheckItem) = Me.getEntsToList(AcadDoc, TrAct, "")
                If Not cList Is Nothing AndAlso cList.Count > 0 Then
                    Dim sList As myCheckItemsGrouped = Me.getGroupedList(AcadDoc, TrAct, cList)
                    If Not sList Is Nothing AndAlso sList.GroupCount > 0 Then
                        Dim dtReport As DataTable = Me.createReportDataset(AcadDoc, TrAct, sList)
                        ' A table is added only when it has at least one row, so a drawing without
                        ' overwritten dimensions still produces a report entry, with the flag
                        ' False and an empty data set.
                        If Not dtReport Is Nothing AndAlso dtReport.Rows.Count > 0 Then dsReport.Tables.Add(dtReport)
                    End If
                End If

                ' add to word document
                WriteDoc.AddElement(Me, dsReport.Tables.Count > 0, ReportResultType, dsReport, ReportHeader, ReportDesc, ReportMaxDetailLines, Nothing, Nothing, Nothing, ReportScreenshotSizePercent)

                ' dispose the transaction
                TrAct.Commit()
                ' Commit before Dispose ends the transaction normally; clearing TrAct afterwards
                ' stops the Finally block from disposing it a second time.
                TrAct.Dispose()
                TrAct = Nothing

                blnret = True

            Catch ex As Exception
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    Call TORTERIOMessaging.MessageAdd2("Fehler bei Berichterstellung.", ex, TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
                Else
                    Call TORTERIOMessaging.MessageAdd2("Error creating report.", ex, TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
                End If
                blnret = False
            Finally
                ' After a successful commit TrAct is already Nothing; on failure the open
                ' transaction is disposed without commit, which abandons it. The document lock is
                ' released last in both cases.
                If Not TrAct Is Nothing Then TrAct.Dispose()
                If Not DocLock Is Nothing Then DocLock.Dispose()
            End Try

        Else
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Call TORTERIOMessaging.MessageAdd2("Modul nicht aktiviert (" & TORTERIORegAppName & "/" & Assembly.GetExecutingAssembly.GetName.Name & ").", Nothing, TORTERIOMessaging.MsgTypes.Warning, False, Nothing)
            Else
                Call TORTERIOMessaging.MessageAdd2("Module not activated (" & TORTERIORegAppName & "/" & Assembly.GetExecutingAssembly.GetName.Name & ").", Nothing, TORTERIOMessaging.MsgTypes.Warning, False, Nothing)
            End If
            blnret = False
        End If

        Return blnret
    End Function

    ''' <summary>
    ''' A dimension counts as overwritten only when its DimensionText is non-empty and lacks the
    ''' "&lt;&gt;" placeholder, which stands for the measured value. An empty DimensionText shows
    ''' the measurement unchanged. Examples: "" gives False, "&lt;&gt; mm" gives False and "1200"
    ''' gives True. Objects that are not dimensions give False.
    ''' </summary>
    Public Overrides Function matchesToList(ByRef TrAct As Transaction, ByRef DBEnt As DBObject) As Boolean
        Dim ret As Boolean = False
        Try

            Dim dim1 As Dimension = TryCast(DBEnt, Dimension)
            If Not dim1 Is Nothing Then
                If Not String.IsNullOrEmpty(dim1.DimensionText) Then
                    If Not dim1.DimensionText.Contains("<>") Then
                        ret = True
                    End If
                End If
            End If
        Catch ex As Exception
            ' The exception is logged and not passed on, so the object simply counts as not
            ' matching.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Call TORTERIOMessaging.MessageAdd2("Fehler bei Evaluierung von Element.", ex, TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
            Else
                Call TORTERIOMessaging.MessageAdd2("Error evaluating entity.", ex, TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
            End If
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Hidden from property browsers. The getter always returns a pattern for type names containing
    ''' DIMENSION, and the empty setter discards assignments, so the filter cannot be changed.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Overrides Property ObjectTypeFilter As String
        Get
            Return "*DIMENSION*"
        End Get
        Set(value As String)

        End Set
    End Property

End Class
