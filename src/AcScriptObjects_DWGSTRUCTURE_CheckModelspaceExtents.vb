''' <summary>
''' EntityList
''' </summary>
<Serializable()> Public Class AcScriptObjects_DWGSTRUCTURE_CheckModelspaceExtents
    Inherits CBoxBase_EntityList


#Region "replace interface-properties from CBoxBase"

    ''' <summary>
    ''' Title of this check. A language code that starts with DE, in any letter case, selects the
    ''' German text, and every other code selects the English one. The other bilingual members
    ''' follow the same rule.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                Return "Elemente außerhalb Koordinatengrenzen (Modellbereich)"
            Else
                Return "Entities outside coordinate limits (model space)"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Prefixes the title with the group name and a line break, so the heading and the title appear
    ''' on separate lines.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                'return with first line predefined:  bold     requires as second property:   AcScriptItemDescriptionsLong
                Return AcScriptItemGroupName & ": " & vbCrLf & "Elemente außerhalb Koordinatengrenzen (Modellbereich)"
            Else
                'return with first line predefined:  bold     requires as second property:   AcScriptItemDescriptionsLong
                Return AcScriptItemGroupName & ": " & vbCrLf & "Entities outside coordinate limits (model space)"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Looks up the group name in a shared table indexed by the numeric language code, so the
    ''' checks in these files share one heading.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_DWGSTRUCTURE(LanguageCodeAsInt)
        End Get
    End Property

    ''' <summary>
    ''' Hard-coded True, which replaces the base default, so this check is always offered as
    ''' enabled.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean 'overwrites default in module CBoxBase
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Returns the same texts as AcScriptItemName. Change both together so the list entry and the
    ''' title stay in step.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String 'overwrites default in module CBoxBase
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                Return "Elemente außerhalb Koordinatengrenzen (Modellbereich)"
            Else
                Return "Entities outside coordinate limits (model space)"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Builds a two-paragraph help text: a summary, a blank line, then a note that results only go
    ''' to an in-memory buffer and that the group's report function must run afterwards to produce a
    ''' document.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim res As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
            res = "Diese Funktion ermittelt Objekte außerhalb definierter Grenzen (nur Modellbereich)."
            res &= vbCrLf
            res &= vbCrLf & "Diese Funktion sammelt die Prüfergebnisse in einem Protokollbuffer (im Memory), um diese auszugeben, muss die Funktion '" & CBoxToolsCAD.CBoxConstants.CBoxGroupName_DWGSTRUCTURE(LanguageCodeAsInt) & " ==> Bericht erstellen/ausgeben (aus Protokollbuffer)' nachfolgend ausgeführt werden."
        Else
            res = "This function evaluates objects outside defined limits (model-space only)."
            res &= vbCrLf
            res &= vbCrLf & "This function stores the analyzation results in a protocoll buffer (in memory), to export them into a word-file you have to run function '" & CBoxToolsCAD.CBoxConstants.CBoxGroupName_DWGSTRUCTURE(LanguageCodeAsInt) & " ==> Report build/save (from protocoll buffer)' after this module here so you get the DOCX-file created."
        End If
        Return res
    End Function

    ''' <summary>
    ''' Fixed metadata strings in year-month-day form. No code in this class reads them.
    ''' </summary>
    Public Overrides ReadOnly Property DateFunctionIntroduction As String
        Get
            Return "2020-05-02"
        End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2022-08-30"
        End Get
    End Property

    ''' <summary>
    ''' Registration name and ID for this module. The name is also inserted into the not-activated
    ''' message in executeFunction.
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
        ' Returns True only when the report step finishes and the transaction commits. An inactive
        ' module or any exception gives False.
        Dim res As Boolean = True

        If IsActivated(System.Reflection.Assembly.GetExecutingAssembly) = True Then
            Dim oDocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
            Dim myTrans As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
            Try
                ' The lock is taken before the transaction. The Finally block releases them in
                ' reverse order, transaction first, then lock.
                oDocLock = AcadDoc.LockDocument
                myTrans = AcadDoc.Database.TransactionManager.StartTransaction

                Dim ReportDS As DataSet = New DataSet
                ' Runs a three-stage pipeline from the base class: collect the entities accepted
                ' by matchesToList, group them, then turn the groups into one report table. Each
                ' stage runs only if the previous one produced something, so a drawing with
                ' nothing outside the limits leaves ReportDS empty.
                Dim myEntList As List(Of CBoxBase_EntityList.myCheckItem) = Me.getEntsToList(AcadDoc, myTrans, "")
                If Not myEntList Is Nothing AndAlso myEntList.Count > 0 Then
                    Dim myEntGroupedList As CBoxBase_EntityList.myCheckItemsGrouped = Me.getGroupedList(AcadDoc, myTrans, myEntList)
                    If Not myEntGroupedList Is Nothing AndAlso myEntGroupedList.GroupCount > 0 Then
                        Dim ReportDT As DataTable = Me.createReportDataset(AcadDoc, myTrans, myEntGroupedList)
                        If Not ReportDT Is Nothing AndAlso ReportDT.Rows.Count > 0 Then
                            ' Only a table with rows is added. WriteDoc.AddElement below runs even
                            ' when nothing was found, and its Tables.Count > 0 argument tells it
                            ' whether a result exists.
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

                ' The transaction only reads, but committing ends it normally, whereas disposing
                ' an uncommitted AutoCAD transaction aborts it.
                myTrans.Commit()

                ' Disposed and cleared here so the Finally block does not dispose it a second
                ' time.
                myTrans.Dispose() : myTrans = Nothing

                res = True
            Catch ex As Exception
                ' The item name is put in front of the error text, and the exception is passed
                ' along with it.
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error in " & AcScriptItemName, ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                res = False
            Finally
                ' Still set only if an exception struck before the commit. Disposing it then
                ' aborts the transaction before the document lock is released.
                If Not myTrans Is Nothing Then
                    myTrans.Dispose()
                    myTrans = Nothing
                End If
                If Not oDocLock Is Nothing Then
                    oDocLock.Dispose()
                    oDocLock = Nothing
                End If
            End Try
        Else
            ' Not activated: the message names the registration app and the assembly, and the
            ' document is never locked.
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
        ' Returns True when the entity's bounding box crosses the configured box on any side,
        ' which marks the entity for the list.
        Dim res As Boolean = False
        Try
            ' If the DBObject is not an Entity, or GeometricExtents cannot be computed, an
            ' exception is thrown here and caught below, leaving res False, so that object is
            ' never reported.
            Dim curEnt As Autodesk.AutoCAD.DatabaseServices.Entity = CType(DBEnt, Autodesk.AutoCAD.DatabaseServices.Entity)

            Dim entExtents As Autodesk.AutoCAD.DatabaseServices.Extents3d = curEnt.GeometricExtents
            Dim myChk As Boolean = False

            ' Each test runs only while no earlier test has fired, so the first crossed side
            ' decides. The comparisons are strict: with XMAX at 10000, a line ending exactly at X
            ' = 10000 passes, but one ending at 10000.5 is flagged. A box from (-12000, 0, 0) to
            ' (-11000, 5, 0) fails on X-min alone.
            If myChk = False Then myChk = entExtents.MinPoint.X < pXMin
            If myChk = False Then myChk = entExtents.MinPoint.Y < pYMin
            If myChk = False Then myChk = entExtents.MinPoint.Z < pZMin
            If myChk = False Then myChk = entExtents.MaxPoint.X > pXMax
            If myChk = False Then myChk = entExtents.MaxPoint.Y > pYMax
            If myChk = False Then myChk = entExtents.MaxPoint.Z > pZMax

            res = myChk

        Catch ex As Exception

        End Try
        Return res
    End Function

#End Region 'override virtual methods from CBoxBase_EntityList

#Region "CBox Parameters"

    ''' <summary>
    ''' Default limits are plus or minus 10000 in X and Y and plus or minus 99999 in Z. Nothing
    ''' keeps a minimum below its maximum. If XMIN is above XMAX, every entity fails an X test,
    ''' because its MinPoint.X never exceeds its MaxPoint.X.
    ''' </summary>
    Private pXMin As Double = -10000
    Private pYMin As Double = -10000
    Private pZMin As Double = -99999
    Private pXMax As Double = 10000
    Private pYMax As Double = 10000
    Private pZMax As Double = 99999

    ''' <summary>
    ''' Extents X-min.
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Limits X-min")>
    <System.ComponentModel.Description("Extents X-min." & vbCrLf & "Grenzen X-min.")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property XMIN As Double
        Get
            ' Passes the backing field straight through to matchesToList. The attributes above
            ' show it in a property grid under Function-Details.
            Return pXMin
        End Get
        Set(value As Double)
            ' Any Double is stored as given. A NaN limit makes its comparison always False, so
            ' that side never flags anything.
            pXMin = value
        End Set
    End Property

    ''' <summary>
    ''' Extents Y-min.
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Limits Y-min")>
    <System.ComponentModel.Description("Extents Y-min." & vbCrLf & "Grenzen Y-min.")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property YMIN As Double
        Get
            Return pYMin
        End Get
        Set(value As Double)
            pYMin = value
        End Set
    End Property

    ''' <summary>
    ''' Extents Z-min.
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Limits Z-min")>
    <System.ComponentModel.Description("Extents Z-min." & vbCrLf & "Grenzen Z-min.")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property ZMIN As Double
        Get
            Return pZMin
        End Get
        Set(value As Double)
            pZMin = value
        End Set
    End Property

    ''' <summary>
    ''' Extents X-max.
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Limits X-max")>
    <System.ComponentModel.Description("Extents X-max." & vbCrLf & "Grenzen X-max.")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property XMAX As Double
        Get
            Return pXMax
        End Get
        Set(value As Double)
            pXMax = value
        End Set
    End Property

    ''' <summary>
    ''' Extents Y-max.
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Limits Y-max")>
    <System.ComponentModel.Description("Extents Y-max." & vbCrLf & "Grenzen Y-max.")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property YMAX As Double
        Get
            Return pYMax
        End Get
        Set(value As Double)
            pYMax = value
        End Set
    End Property

    ''' <summary>
    ''' Extents Z-max.
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Limits Z-max")>
    <System.ComponentModel.Description("Extents Z-max." & vbCrLf & "Grenzen Z-max.")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property ZMAX As Double
        Get
            Return pZMax
        End Get
        Set(value As Double)
            ' Takes effect on the next run, because matchesToList reads the field for each entity.
            pZMax = value
        End Set
    End Property

    ''' <summary>
    ''' Activate only if entity is on modelspace
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Overrides Property ModelspaceOnly As Boolean
        Get
            ' Returns True whatever was set, so any code reading this property sees the
            ' model-space restriction switched on.
            Return True
        End Get
        Set(value As Boolean)
            ' The value still reaches the base property, but the getter above never reports it.
            MyBase.ModelspaceOnly = value
        End Set
    End Property


#End Region 'CBox Parameters


End Class
