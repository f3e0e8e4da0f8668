''' <summary>
''' EntityList
''' </summary>
<Serializable()> Public Class AcScriptObjects_DWGSTRUCTURE_EntityList
    Inherits CBoxBase_EntityList


#Region "replace interface-properties from CBoxBase"

    ''' <summary>
    ''' Same bilingual rule as the other checks: a language code that starts with DE, in any case,
    ''' selects German.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                Return "Elemente gruppiert nach Layer und/oder nach Objekttyp"
            Else
                Return "Entities grouped by layer and/or by object type"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Group name, colon and line break, followed by the title.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                'return with first line predefined:  bold     requires as second property:   AcScriptItemDescriptionsLong
                Return AcScriptItemGroupName & ": " & vbCrLf & "Elemente gruppiert nach Layer und/oder nach Objekttyp"
            Else
                'return with first line predefined:  bold     requires as second property:   AcScriptItemDescriptionsLong
                Return AcScriptItemGroupName & ": " & vbCrLf & "Entities grouped by layer and/or by object type"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_DWGSTRUCTURE(LanguageCodeAsInt)
        End Get
    End Property

    ''' <summary>
    ''' Hard-coded True, which replaces the base default, so this property never reports the check
    ''' as disabled.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean 'overwrites default in module CBoxBase
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Returns the same strings as AcScriptItemName.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String 'overwrites default in module CBoxBase
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                Return "Elemente gruppiert nach Layer und/oder nach Objekttyp"
            Else
                Return "Entities grouped by layer and/or by object type"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Help text: a summary, a blank line, then the note that results stay in the in-memory buffer
    ''' until the group's report function runs.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim res As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
            res = "Diese Funktion ermittelt die Anzahl der Objekte gruppiert nach Layer und/oder nach Objekttyp (wahlweise gesamte DWG oder nur Modellbereich)."
            res &= vbCrLf
            res &= vbCrLf & "Diese Funktion sammelt die Prüfergebnisse in einem Protokollbuffer (im Memory), um diese auszugeben, muss die Funktion '" & CBoxToolsCAD.CBoxConstants.CBoxGroupName_DWGSTRUCTURE(LanguageCodeAsInt) & " ==> Bericht erstellen/ausgeben (aus Protokollbuffer)' nachfolgend ausgeführt werden."
        Else
            res = "This function lists the number of entities, grouped by layer and/or by object type (optional only model-space)."
            res &= vbCrLf
            res &= vbCrLf & "This function stores the analyzation results in a protocoll buffer (in memory), to export them into a word-file you have to run function '" & CBoxToolsCAD.CBoxConstants.CBoxGroupName_DWGSTRUCTURE(LanguageCodeAsInt) & " ==> Report build/save (from protocoll buffer)' after this module here so you get the DOCX-file created."
        End If
        Return res
    End Function

    ''' <summary>
    ''' Fixed metadata strings, the two being identical here. No code in this class reads them.
    ''' </summary>
    Public Overrides ReadOnly Property DateFunctionIntroduction As String
        Get
            Return "2020-05-10"
        End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2020-05-10"
        End Get
    End Property


#End Region 'replace interface-properties from CBoxBase


#Region "override virtual methods from CBoxBase_EntityList"

    ''' <summary>
    ''' Needs no setup, so it always reports success and ignores Path.
    ''' </summary>
    Public Overrides Function initAssembly(Path As String) As Boolean
        Dim res As Boolean = False
        Try
            res = True
        Catch ex As Exception

        End Try
        Return res
    End Function

    ''' <summary>
    ''' execute CBox_Function here :-))
    ''' </summary>
    Public Overrides Function executeFunction(AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean
        ' True only if the report step and the commit finish. A missing activation or any
        ' exception gives False.
        Dim res As Boolean = True

        ' Checks activation for the assembly that contains this class, before the document is
        ' touched.
        If IsActivated(System.Reflection.Assembly.GetExecutingAssembly) = True Then
            Dim oDocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
            Dim myTrans As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
            Try
                ' The document lock is taken before the transaction, so both cover all reading
                ' done by the base-class helpers.
                oDocLock = AcadDoc.LockDocument
                myTrans = AcadDoc.Database.TransactionManager.StartTransaction

                Dim ReportDS As DataSet = New DataSet
                ' matchesToList accepts everything, so this list holds every entity that
                ' getEntsToList walks. The base-class grouping and table stages then form the
                ' layer and type buckets shown in the report.
                Dim myEntList As List(Of CBoxBase_EntityList.myCheckItem) = Me.getEntsToList(AcadDoc, myTrans, "")
                If Not myEntList Is Nothing AndAlso myEntList.Count > 0 Then
                    Dim myEntGroupedList As CBoxBase_EntityList.myCheckItemsGrouped = Me.getGroupedList(AcadDoc, myTrans, myEntList)
                    If Not myEntGroupedList Is Nothing AndAlso myEntGroupedList.GroupCount > 0 Then
                        Dim ReportDT As DataTable = Me.createReportDataset(AcadDoc, myTrans, myEntGroupedList)
                        ' A table is added only when it has rows. When none is added, the DataSet
                        ' stays empty and WriteDoc.AddElement is still called with False as its
                        ' found flag.
                        If Not ReportDT Is Nothing AndAlso ReportDT.Rows.Count > 0 Then
                            ReportDS.Tables.Add(ReportDT)
                        End If
                    End If
                End If

                'write file....
                WriteDoc.AddElement(Me, ReportDS.Tables.Count > 0, ReportResultType, ReportDS,
                                                                                                        ReportHeader,
                                                                                                            ReportDesc,
                                                                                                                ReportMaxDetailLines,
                                                                                                                        Nothing, Nothing, Nothing, ReportScreenshotSizePercent)

                ' Committing ends the read-only transaction normally. The Dispose and Nothing
                ' assignment that follow stop the Finally block from disposing it twice.
                myTrans.Commit()

                myTrans.Dispose() : myTrans = Nothing

                res = True
            Catch ex As Exception
                ' This message does not include the item name.
                If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                    ' The exception object goes with the message so its details reach the
                    ' messaging layer.
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Berichterstellung.", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error creating report.", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                End If
                res = False
            Finally
                ' Non-Nothing only after an exception before the commit. Disposing it then aborts
                ' the transaction, and the lock is released afterwards.
                If Not myTrans Is Nothing Then
                    myTrans.Dispose()
                    myTrans = Nothing
                End If
                ' The lock is released last, once the transaction is gone.
                If Not oDocLock Is Nothing Then oDocLock.Dispose()
            End Try
        Else
            If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                ' This class does not override TORTERIORegAppName, so the inherited value appears
                ' in this message.
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Modul nicht aktiviert (" & TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, False, Nothing)
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Module not activated (" & TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, False, Nothing)
            End If
            ' An inactive module returns False without locking the document.
            res = False
        End If

        Return res
    End Function

    ''' <summary>
    ''' return with 'TRUE' for items to count
    ''' </summary>
    Public Overrides Function matchesToList(ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, ByRef DBEnt As Autodesk.AutoCAD.DatabaseServices.DBObject) As Boolean
        ' Accepts every object it is offered, so this check filters nothing itself. Which objects
        ' are offered is decided by the base class.
        Return True
    End Function

#End Region 'override virtual methods from CBoxBase_EntityList


#Region "CBox Parameters"

    Private pModelSpaceOnly As Boolean = True
    Private pObjectTypes As String = "*"
    Private pLayerNameFilter As String = "*"


#End Region 'CBox Parameters


End Class
