''' <summary>
''' EntityList
''' </summary>
<Serializable()> Public Class AcScriptObjects_DWGSTRUCTURE_FindEED
    Inherits CBoxBase_EntityList


#Region "replace interface-properties from CBoxBase"

    ''' <summary>
    ''' Title of this check. A language code that starts with DE, in any case, selects German, and
    ''' any other code selects English.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                Return "Elemente mit EED-Daten"
            Else
                Return "Entities containing EED-Data"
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
                Return AcScriptItemGroupName & ": " & vbCrLf & "Elemente mit EED-Daten"
            Else
                'return with first line predefined:  bold     requires as second property:   AcScriptItemDescriptionsLong
                Return AcScriptItemGroupName & ": " & vbCrLf & "Entities containing EED-Data"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_DWGSTRUCTURE(LanguageCodeAsInt)
        End Get
    End Property

    ''' <summary>
    ''' Hard-coded True, which replaces the base default.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean 'overwrites default in module CBoxBase
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String 'overwrites default in module CBoxBase
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                Return "Elemente mit EED-Daten"
            Else
                Return "Entities containing EED-Data"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Help text: a summary, a blank line, then the note that results stay in memory until the
    ''' group's report function runs.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim res As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
            res = "Diese Funktion ermittelt die Anzahl der Objekte welche EED Daten besitzen (wahlweise gesamte DWG oder nur Modellbereich)."
            res &= vbCrLf
            res &= vbCrLf & "Diese Funktion sammelt die Prüfergebnisse in einem Protokollbuffer (im Memory), um diese auszugeben, muss die Funktion '" & CBoxToolsCAD.CBoxConstants.CBoxGroupName_DWGSTRUCTURE(LanguageCodeAsInt) & " ==> Bericht erstellen/ausgeben (aus Protokollbuffer)' nachfolgend ausgeführt werden."
        Else
            res = "This function evaluates number of entities having EED data assigned (optional only model-space)."
            res &= vbCrLf
            res &= vbCrLf & "This function stores the analyzation results in a protocoll buffer (in memory), to export them into a word-file you have to run function '" & CBoxToolsCAD.CBoxConstants.CBoxGroupName_DWGSTRUCTURE(LanguageCodeAsInt) & " ==> Report build/save (from protocoll buffer)' after this module here so you get the DOCX-file created."
        End If
        Return res
    End Function

    ''' <summary>
    ''' Fixed metadata strings. No code in this class reads them.
    ''' </summary>
    Public Overrides ReadOnly Property DateFunctionIntroduction As String
        Get
            Return "2021-04-05"
        End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2021-04-05"
        End Get
    End Property

    ''' <summary>
    ''' Registration name and ID. The name also appears in the not-activated message in
    ''' executeFunction.
    ''' </summary>
    Public Overrides ReadOnly Property TORTERIORegAppName As String = "CBox_Advanced"
    Public Overrides ReadOnly Property TORTERIORegAppID As String = "5930"


#End Region 'replace interface-properties from CBoxBase


#Region "override virtual methods from CBoxBase_EntityList"

    ''' <summary>
    ''' Needs no setup, so it reports success and ignores Path.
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
        ' True only when the report step and the commit finish. An inactive module or any
        ' exception gives False.
        Dim res As Boolean = True

        If IsActivated(System.Reflection.Assembly.GetExecutingAssembly) = True Then
            Dim oDocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
            Dim myTrans As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
            Try
                oDocLock = AcadDoc.LockDocument
                myTrans = AcadDoc.Database.TransactionManager.StartTransaction

                Dim ReportDS As DataSet = New DataSet
                ' Collects only the entities for which matchesToList finds a matching EED
                ' application name, then groups them and builds one report table. Each stage runs
                ' only when the one before it produced output.
                Dim myEntList As List(Of CBoxBase_EntityList.myCheckItem) = Me.getEntsToList(AcadDoc, myTrans, "")
                If Not myEntList Is Nothing AndAlso myEntList.Count > 0 Then
                    Dim myEntGroupedList As CBoxBase_EntityList.myCheckItemsGrouped = Me.getGroupedList(AcadDoc, myTrans, myEntList)
                    If Not myEntGroupedList Is Nothing AndAlso myEntGroupedList.GroupCount > 0 Then
                        Dim ReportDT As DataTable = Me.createReportDataset(AcadDoc, myTrans, myEntGroupedList)
                        ' Only a table with rows enters ReportDS. WriteDoc.AddElement runs either
                        ' way, and Tables.Count > 0 tells it whether anything matched.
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

                ' Committing ends the read-only transaction normally. Clearing the variable
                ' afterwards stops the Finally block from disposing it again.
                myTrans.Commit()

                myTrans.Dispose() : myTrans = Nothing

                res = True
            Catch ex As Exception
                ' The error text in either language carries no item name. The exception itself is
                ' handed to the messaging call.
                If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Berichterstellung.", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error creating report.", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                End If
                res = False
            Finally
                ' Set only when an exception struck before the commit. Disposing it then aborts
                ' the transaction, and the lock is released after it.
                If Not myTrans Is Nothing Then
                    myTrans.Dispose()
                    myTrans = Nothing
                End If
                If Not oDocLock Is Nothing Then oDocLock.Dispose()
            End Try
        Else
            ' Not activated: the message names the registration app and the assembly, and nothing
            ' is locked.
            If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Modul nicht aktiviert (" & TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, False, Nothing)
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Module not activated (" & TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, False, Nothing)
            End If
            res = False
        End If

        Return res
    End Function

    ''' <summary>
    ''' return with 'TRUE' for items to count
    ''' </summary>
    Public Overrides Function matchesToList(ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, ByRef DBEnt As Autodesk.AutoCAD.DatabaseServices.DBObject) As Boolean
        ' Returns True when any application name in the object's extended data matches one entry
        ' of the filter list. XData arrives as a ResultBuffer of TypedValues, and group code 1001
        ' marks the registered application name that opens each application's block. Only those
        ' entries are compared, and the data values beneath them are ignored.
        Dim res As Boolean = False

        Dim rbXData As Autodesk.AutoCAD.DatabaseServices.ResultBuffer = DBEnt.XData
        ' An object without XData, or with an empty buffer, stays False. The loop does not stop at
        ' the first match, and res only ever changes from False to True.
        If Not rbXData Is Nothing AndAlso rbXData.AsArray.Length > 0 Then
            Dim rbList As Autodesk.AutoCAD.DatabaseServices.TypedValue() = rbXData.AsArray
            For Each rbItem In rbList
                If rbItem.TypeCode = 1001 Then
                    Dim curAppName As String = CStr(rbItem.Value)
                    ' The filter entries come from EEDFilterArr, which is built once and reused
                    ' for every object checked.
                    If CBoxToolsCAD.isStringPartOfList(curAppName, EEDFilterArr, False) = True Then res = True
                End If
            Next
        End If
        ' The buffer returned by XData is disposed here after use, including when it held no
        ' entries.
        If rbXData IsNot Nothing Then rbXData.Dispose()

        Return res
    End Function

    ''' <summary>
    ''' Cache of the split filter entries, plus a flag that records whether the cache matches the
    ''' current filter text.
    ''' </summary>
    Private pEEDFilterArr() As String
    Private pEEDFilterArrEvaluated As Boolean = False
    ''' <summary>
    ''' The array is built on first read and then cached until EEDAppNameFilter is set again.
    ''' </summary>
    Private ReadOnly Property EEDFilterArr As String()
        Get
            ' The array is rebuilt only when the flag is clear, which happens on first use and
            ' after each EEDAppNameFilter assignment.
            If pEEDFilterArrEvaluated = False Then
                ' A blank filter becomes "*" and is written back to the backing field, so
                ' EEDAppNameFilter also reads "*" afterwards.
                If String.IsNullOrWhiteSpace(pEEDAppNameFilter) Then pEEDAppNameFilter = "*"
                ' Commas and semicolons both act as separators. Example: "APP1,APP2; X*" gives
                ' three trimmed entries: APP1, APP2 and X*.
                pEEDFilterArr = Split(pEEDAppNameFilter.Replace(",", ";"), ";").Select(Function(s) s.Trim).ToArray 'create new list with sign ';' separated list
                ' Setting the flag makes later reads return the same array without splitting
                ' again.
                pEEDFilterArrEvaluated = True
            End If
            Return pEEDFilterArr
        End Get
    End Property

#End Region 'override virtual methods from CBoxBase_EntityList


#Region "CBox Parameters"

    ''' <summary>
    ''' The default is the "*" pattern. The text is split into entries only when EEDFilterArr is
    ''' read.
    ''' </summary>
    Private pEEDAppNameFilter As String = "*"
    ''' <summary>
    ''' This defines a filter for EED-ApplicationName (wildchar allowed, multiple names to be separated with ';'). 
    ''' Dieser Filter definiert EED-Applikationsnamen, nach denen gesucht wird (Wildchar zulässig, Mehrfachangaben mit Strichpunkt ';' getrennt).
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("EED AppName-Filter")>
    <System.ComponentModel.Description("This defines a filter for EED-ApplicationName (wildchar allowed, multiple names to be separated with ';'). " & vbCrLf & "Dieser Filter definiert EED-Applikationsnamen, nach denen gesucht wird (Wildchar zulässig, Mehrfachangaben mit Strichpunkt ';' getrennt).")>
    <System.ComponentModel.Category("Function-Details: Filter Selection")>
    Public Overridable Property EEDAppNameFilter As String
        Get
            ' Returns the stored text, already trimmed, not the split entries.
            Return pEEDAppNameFilter
        End Get
        Set(value As String)
            ' Names split apart later are trimmed each, e.g. "A; B" gives "A" and "B".
            pEEDAppNameFilter = value.Trim
            ' Clearing the flag makes the next EEDFilterArr read split the new text. Without it,
            ' the old entries would stay in use.
            pEEDFilterArrEvaluated = False
        End Set
    End Property


#End Region 'CBox Parameters


End Class
