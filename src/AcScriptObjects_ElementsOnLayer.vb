' Counts drawing objects per layer for the report, following the same run sequence as the other
' check modules. executeFunction locks the document, opens a transaction and lets the inherited
' stages collect, group and tabulate objects, then passes the data set to WriteDoc.AddElement.
' matchesToList accepts every object it is given, so the inherited stages alone decide which
' objects are counted and how they are grouped. No ObjectTypeFilter is overridden here, so the
' base class value applies. The module reports itself as outdated and returns a fixed pattern from
' ModuleLimitedToCompanies.
Imports TORTERIO.TORTERIOTools
Imports TORTERIOAcadDwg
Imports TORTERIOAcadDwg.TORTERIOAcadDwgTool


Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Imports System.Math
Imports Autodesk.AutoCAD.EditorInput
Imports System.Reflection

<Serializable()> Public Class AcScriptObjects_ElementsOnLayer
    Inherits TORTERIO.CBox.CBoxBase_EntityList


    Private pLayerName As String = "*"

    Public Sub New()


    End Sub


    Public Overrides ReadOnly Property AcScriptItemName() As String
        Get
            ' German is selected when the short language code starts with "de" in any casing;
            ' every other code, including an empty one, yields English.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Elemente je Layer (outdated)"
            Else
                Return "Objects per Layer (outdated)"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return AcScriptItemGroupName & ": " & vbNewLine &
                        "Elemente je Layer (outdated)"
            Else
                Return AcScriptItemGroupName & ": " & vbNewLine &
                        "Number of objects on layer (outdated)"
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
                Return "Elemente je Layer (outdated)"
            Else
                Return "Number of objects on layer (outdated)"
            End If
        End Get

    End Property


    ''' <summary>
    ''' The first line points to the replacement function. The last paragraph embeds the group name
    ''' so the user can locate the report function needed to export the buffered results.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim ret As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            ret = "Ersetzt durch 'Elemente gruppiert nach Layer und/oder nach Objekttyp'."
            ret = ret & vbNewLine & "Diese Funktion ermittelt die Anzahl der Elemente je Layer (nur Modellbereich)."
            ret = ret & vbNewLine
            ret = ret & vbNewLine & "Diese Funktion sammelt die Prüfergebnisse in einem Protokollbuffer (im Memory), um diese auszugeben, muss die Funktion '" &
                    CBoxToolsCAD.CBoxConstants.CBoxGroupName_DWGSTRUCTURE(CBoxBase.LanguageCodeAsInt) & " ==> Bericht erstellen/ausgeben (aus Protokollbuffer)' nachfolgend ausgeführt werden."
        Else
            ret = "Replaced by 'Entities grouped by layer and/or by object type'"
            ret = ret & vbNewLine & "This function counts the number of objects by layer (model-space only)."
            ret = ret & vbNewLine
            ret = ret & vbNewLine & "This function stores the analyzation results in a protocoll buffer (in memory), to export them into a word-file you have to run function '" &
                    CBoxToolsCAD.CBoxConstants.CBoxGroupName_DWGSTRUCTURE(CBoxBase.LanguageCodeAsInt) & " ==> Report build/save (from protocoll buffer)' after this module here so you get the DOCX-file created."
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Returns a fixed pattern ending in an asterisk; how it is matched against anything is left to
    ''' the base class.
    ''' </summary>
    Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
        Get
            Return "TORTERIO_*"
        End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2020-05-06"
        End Get

    End Property

    ''' <summary>
    ''' Always True and hidden from property browsers, so the module marks itself outdated on every
    ''' call.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Overrides ReadOnly Property isOutdated As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Performs no setup; the Try contains only the assignment, so the result is always True.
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

        ' When activation fails, nothing in the drawing is touched; a warning naming the
        ' registered application and this assembly is logged and False is returned.
        If IsActivated(Assembly.GetExecutingAssembly) Then
            ' get transaction
            Dim TrAct As Transaction = Nothing
            Dim DocLock As DocumentLock = Nothing

            Try
                ' lock the document
                DocLock = AcadDoc.LockDocument()

                ' start transaction
                TrAct = AcadDoc.Database.TransactionManager.StartTransaction()

                Dim dsReport As New DataSet

                ' The empty third argument is passed unchanged. If the list is null or empty, the
                ' data set stays empty and AddElement receives False as its flag.
                Dim cList As List(Of myCheckItem) = Me.getEntsToList(AcadDoc, TrAct, "")
                If Not cList Is Nothing AndAlso cList.Count > 0 Then
                    Dim sList As myCheckItemsGrouped = Me.getGroupedList(AcadDoc, TrAct, cList)
                    If Not sList Is Nothing AndAlso sList.GroupCount > 0 Then
                        Dim dtReportLayer As DataTable = Me.createReportDataset(AcadDoc, TrAct, sList)
                        ' Only a table with at least one row is added, so an empty result does not
                        ' leave an empty table in the report data.
                        If Not dtReportLayer Is Nothing AndAlso dtReportLayer.Rows.Count > 0 Then dsReport.Tables.Add(dtReportLayer)
                    End If
                End If

                ' add to word document
                WriteDoc.AddElement(Me, dsReport.Tables.Count > 0, ReportResultType, dsReport, ReportHeader, ReportDesc, ReportMaxDetailLines, Nothing, Nothing, Nothing, ReportScreenshotSizePercent)

                ' dispose the transaction
                TrAct.Commit()
                ' Committing ends the transaction normally; setting TrAct to Nothing keeps the
                ' Finally block from disposing it again.
                TrAct.Dispose()
                TrAct = Nothing

                blnret = True

            Catch ex As Exception
                ' The message is built from AcScriptItemName, so it follows the same language
                ' switch; in English it reads "Error in Objects per Layer (outdated)".
                Call TORTERIOMessaging.MessageAdd2("Error in " & AcScriptItemName, ex, TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
                blnret = False
            Finally
                ' Runs on both success and failure: an uncommitted transaction is disposed, and
                ' the document lock is released afterwards.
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
    ''' Accepts every object unconditionally, with no type or property test.
    ''' </summary>
    Public Overrides Function matchesToList(ByRef TrAct As Transaction, ByRef DBEnt As DBObject) As Boolean
        Return True
    End Function
End Class
