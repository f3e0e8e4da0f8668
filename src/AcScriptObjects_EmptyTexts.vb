' Finds Text and MText entities whose visible text is empty or only whitespace and adds them to
' the report. executeFunction locks the document, opens one transaction and passes it to the
' inherited stages that collect, group and tabulate entities. Each stage runs only if the previous
' one returned a non-empty result. ObjectTypeFilter narrows candidates to type names ending in
' TEXT, and matchesToList then accepts only exact DBText or MText objects whose text trims to
' nothing. WriteDoc.AddElement is always called, flagged by whether a table was produced, and the
' transaction and lock are released in the Finally block.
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


<Serializable()> Public Class AcScriptObjects_EmptyTexts
    Inherits TORTERIO.CBox.CBoxBase_EntityList

    Public Overrides ReadOnly Property AcScriptItemName() As String
        Get
            ' German text is chosen when the uppercased short language code starts with "DE"; any
            ' other code, including an empty one, gives English.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Elemente leere Texte"
            Else
                Return "Entities empty text objects"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return AcScriptItemGroupName & ": " & vbNewLine &
                        "Elemente leere Texte"
            Else
                Return AcScriptItemGroupName & ": " & vbNewLine &
                        "Entities empty text objects"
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
                Return "Elemente leere Texte"
            Else
                Return "Entities empty text objects"
            End If
        End Get

    End Property

    ''' <summary>
    ''' The second paragraph embeds the group name so the user knows which report function to run
    ''' afterwards to export the in-memory results.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim ret As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            ret = "Diese Funktion ermittelt die Anzahl der leeren Text- und MText-Objekte."
            ret = ret & vbNewLine
            ret = ret & vbNewLine & "Diese Funktion sammelt die Prüfergebnisse in einem Protokollbuffer (im Memory), um diese auszugeben, muss die Funktion '" &
                    CBoxToolsCAD.CBoxConstants.CBoxGroupName_DWGSTRUCTURE(CBoxBase.LanguageCodeAsInt) & " ==> Bericht erstellen/ausgeben (aus Protokollbuffer)' nachfolgend ausgeführt werden."
        Else
            ret = "This function counts the number of empty Text as well as MText-objects."
            ret = ret & vbNewLine
            ret = ret & vbNewLine & "This function stores the analyzation results in a protocoll buffer (in memory), to export them into a word-file you have to run function '" &
                    CBoxToolsCAD.CBoxConstants.CBoxGroupName_DWGSTRUCTURE(CBoxBase.LanguageCodeAsInt) & " ==> Report build/save (from protocoll buffer)' after this module here so you get the DOCX-file created."
        End If
        Return ret
    End Function

    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2020-05-07"
        End Get

    End Property

    ''' <summary>
    ''' Does no work; the Try holds only the assignment, so True is returned on every call.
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

        ' When activation fails, no transaction is opened; a warning naming the registered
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

                Dim dsReport As New DataSet

                ' A null or empty list skips grouping and table creation, leaving dsReport without
                ' tables.
                Dim cList As List(Of myCheckItem) = Me.getEntsToList(AcadDoc, TrAct, "")
                If Not cList Is Nothing AndAlso cList.Count > 0 Then
                    Dim sList As myCheckItemsGrouped = Me.getGroupedList(AcadDoc, TrAct, cList)
                    If Not sList Is Nothing AndAlso sList.GroupCount > 0 Then
                        Dim dtReport As DataTable = Me.createReportDataset(AcadDoc, TrAct, sList)
                        ' Only a table with rows is kept, so AddElement receives True only when at
                        ' least one empty text was reported.
                        If Not dtReport Is Nothing AndAlso dtReport.Rows.Count > 0 Then dsReport.Tables.Add(dtReport)
                    End If
                End If

                ' add to word document
                WriteDoc.AddElement(Me, dsReport.Tables.Count > 0, ReportResultType, dsReport, ReportHeader, ReportDesc, ReportMaxDetailLines, Nothing, Nothing, Nothing, ReportScreenshotSizePercent)

                ' dispose the transaction
                TrAct.Commit()
                ' Commit then Dispose closes the transaction normally; clearing TrAct prevents a
                ' second Dispose in Finally.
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
                ' If an exception left the transaction open, it is disposed here without commit;
                ' the document lock is always released last.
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

    Public Overrides Function matchesToList(ByRef TrAct As Transaction, ByRef DBEnt As DBObject) As Boolean
        Dim ret As Boolean = False
        Try

            ' Compares runtime type names exactly rather than testing with TypeOf. Derived types
            ' such as AttributeDefinition and AttributeReference inherit from DBText but have
            ' other names, so they never match, even if their text is empty.
            Dim sType As String = DBEnt.GetType.Name
            If sType = GetType(Autodesk.AutoCAD.DatabaseServices.DBText).Name Then
                ' A TextString of "   " trims to "" and gives True, while "A" gives False. A null
                ' TextString throws on Trim, which lands in the Catch and returns False.
                ret = String.IsNullOrWhiteSpace(CType(DBEnt, Autodesk.AutoCAD.DatabaseServices.DBText).TextString.Trim())
            ElseIf sType = GetType(Autodesk.AutoCAD.DatabaseServices.MText).Name Then
                ' MText.Text is the content without formatting codes, so an MText whose contents
                ' hold only format codes also counts as empty.
                ret = String.IsNullOrWhiteSpace(CType(DBEnt, Autodesk.AutoCAD.DatabaseServices.MText).Text.Trim())
            End If


        Catch ex As Exception
            ' The exception is logged and not rethrown; the entity is treated as not matching.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Call TORTERIOMessaging.MessageAdd2("Fehler bei Evaluierung von Element.", ex, TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
            Else
                Call TORTERIOMessaging.MessageAdd2("Error evaluating entity.", ex, TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
            End If
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Hidden from property browsers. The getter always returns a pattern for type names ending in
    ''' TEXT, and the empty setter ignores assignments, so callers cannot widen or change the
    ''' filter.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Overrides Property ObjectTypeFilter As String
        Get
            Return "*TEXT"
        End Get
        Set(value As String)

        End Set
    End Property


End Class
