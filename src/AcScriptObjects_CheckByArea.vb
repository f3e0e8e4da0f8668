' Lists model-space entities whose area falls inside, or outside, a configurable minimum/maximum
' range, and hands the result to the shared report writer. executeFunction checks activation,
' locks the document, opens a transaction and supplies a default object-type filter when none is
' set. It then collects candidate entities, groups them, builds a report table and passes the
' DataSet to WriteDoc. matchesToList makes the per-entity decision from the closed-curve or hatch
' area and the three filter properties, which hold the only state the check uses.
Imports System.ComponentModel
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

<Serializable()>
Public Class AcScriptObjects_CheckByArea
    Inherits CBoxBase_EntityList
#Region "Definitions"
    Const pToleranceZ = 0.000001
    ''' <summary>
    ''' Lower area bound, inclusive; kept at zero or above by the AreaMIN setter.
    ''' </summary>
    Private pAreaMIN As Double = 0
    ''' <summary>
    ''' Upper area bound, inclusive. With the defaults 0 and 1000, an entity of area 1000 still
    ''' counts as inside the range.
    ''' </summary>
    Private pAreaMAX As Double = 1000
    Private tObjectTypeFilterIfEmoty As String = "POLYLINE,LWPOLYLINE,3DPOLYLINE,LINE,ARC,CIRCLE,SPLINE"
    ''' <summary>
    ''' True lists entities inside [MIN, MAX]; False lists entities outside it.
    ''' </summary>
    Private pAreaFilterInsideMinMax As Boolean = True
#End Region

#Region "Constructor"
    Public Sub New()
    End Sub
#End Region

#Region "CBoxBase Overrides"
    ''' <summary>
    ''' German text is chosen when the language code starts with "DE", in any case; every other
    ''' language gets English.
    ''' </summary>
    Overrides ReadOnly Property AcScriptItemName As String
        Get
            'this is the display name of the module (in user language!)
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then Return "Flächenobjekte nach Größenfilter listen"
            Return "Polygonal objects by area (curves/hatches evaluate by size)"
        End Get
    End Property
    Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            'this is the description of the module (in user language!)
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then Return AcScriptItemGroupName & ": " & vbNewLine & "Flächenobjekte nach Größenfilter listen"
            Return AcScriptItemGroupName & ": " & vbNewLine & "Polygonal objects by area (curves/hatches evaluate by size)"
        End Get
    End Property
    Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            'this is to assign the modules to a certain group
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_DWGSTRUCTURE(LanguageCodeAsInt)
        End Get
    End Property
    Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            'if false, the loading will be skipped
            Return True
        End Get
    End Property
    Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            'this is the display name of the module (in user language!)
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then Return "Flächenobjekte nach Größenfilter listen"
            Return "Polygonal objects by area (curves/hatches evaluate by size)"
        End Get
    End Property
    Overrides Function AcScriptItemDescriptionsLong() As String
        Dim s As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            s = "Diese Funktion listet Elemente, die in einen bestimmten Flächenbereich fallen (Auswertung nur im Modellbereich)."
            s &= vbNewLine & "Ausgewertet werden geschlossene Linienzüge (wie Polyline, Spline, Regions) und optional Schraffuren."
            s &= vbNewLine & "Wenn keine Objektfilter-Angabe, dann wird dieses angenommen: POLYLINE,LWPOLYLINE,3DPOLYLINE,LINE,ARC,CIRCLE,SPLINE"
            s &= vbNewLine & "HATCH wäre hier möglich, wenn Schraffuren ebenfalls ausgewertet werdens sollen."
            s &= vbNewLine
            s &= vbNewLine & "Diese Funktion sammelt die Prüfergebnisse in einem Protokollbuffer (im Memory), um diese auszugeben, muss die Funktion '" & CBoxToolsCAD.CBoxConstants.CBoxGroupName_DWGSTRUCTURE(LanguageCodeAsInt) & " ==> Bericht erstellen/ausgeben (aus Protokollbuffer)' nachfolgend ausgeführt werden."
            Return s
        End If
        s = "This function lists objects matching with an area filter (only model-space)."
        s &= vbNewLine & "Evaluated object types are closed curves (like polyline, spline, region) and optional hatches."
        s &= vbNewLine & "Default object-filter (in case nothing is defined): POLYLINE,LWPOLYLINE,3DPOLYLINE,LINE,ARC,CIRCLE,SPLINE"
        s &= vbNewLine & "HATCH could be used too in case of hatch areas should be evaluated."
        s &= vbNewLine
        s &= vbNewLine & "This function stores the analyzation results in a protocoll buffer (in memory), to export them into a word-file you have to run function '" & CBoxToolsCAD.CBoxConstants.CBoxGroupName_DWGSTRUCTURE(LanguageCodeAsInt) & " ==> Report build/save (from protocoll buffer)' after this module here so you get the DOCX-file created."
        Return s
    End Function

    Overrides ReadOnly Property DateFunctionIntroduction As String
        Get
            Return "2019-08-13"
        End Get
    End Property
    Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2022-08-30"
        End Get
    End Property
    Overrides ReadOnly Property TORTERIORegAppName As String = "CBox_Advanced"
    Overrides ReadOnly Property TORTERIORegAppID As String = "5930"
    ''' <summary>
    ''' Returns True unless the body throws, in which case the result stays False.
    ''' </summary>
    Overrides Function initAssembly(Path As String) As Boolean
        Dim erg As Boolean = False
        Try
            'this routine is run after assembly-load but before executeAcScriptItem!!
            '(if you need to do some preparations)

            'successfull initialization? Transfer result to TRUE!
            erg = True

        Catch ex As Exception

        End Try
        Return erg
    End Function

    ''' <summary>
    ''' Returns False when the module is not activated or when any step of the report throws;
    ''' otherwise True.
    ''' </summary>
    Overrides Function executeFunction(AcadDoc As Document) As Boolean
        Dim erg As Boolean = True
        With Me
            ' Activation is checked against the assembly that contains this class; the else branch
            ' only posts a message and never touches the drawing.
            If .IsActivated(System.Reflection.Assembly.GetExecutingAssembly) Then
                Dim TrAct As Transaction = Nothing
                Dim DocLock As DocumentLock = Nothing
                Try
                    ' The document is locked before the transaction starts, and Finally disposes
                    ' the transaction before the lock is released.
                    DocLock = AcadDoc.LockDocument
                    TrAct = AcadDoc.Database.TransactionManager.StartTransaction

                    'Make sure we always use the DEFAULT filter for current part, if attribute is empty.

                    If String.IsNullOrWhiteSpace(.ObjectTypeFilter.Replace(";", "").Replace(",", "")) OrElse
                        .ObjectTypeFilter = "*" Then
                        .ObjectTypeFilterOverride = "POLYLINE,LWPOLYLINE,3DPOLYLINE,LINE,ARC,CIRCLE,SPLINE"
                    Else
                        ' An explicit filter clears any override left from an earlier run, so the
                        ' user's own filter applies.
                        .ObjectTypeFilterOverride = ""
                    End If

                    Dim bItemsFound As Boolean = False
                    Dim DS As New DataSet

                    ' Candidate entities come from the base-class collector within this
                    ' transaction.
                    Dim myEntsToList As List(Of CBoxBase_EntityList.myCheckItem) = Me.getEntsToList(AcadDoc, TrAct, "")

                    ' Each stage runs only if the one before produced something, so an empty
                    ' drawing or no matches leaves the DataSet without tables.
                    If Not myEntsToList Is Nothing AndAlso myEntsToList.Count > 0 Then
                        Dim myGroupedList As myCheckItemsGrouped = Me.getGroupedList(AcadDoc, TrAct, myEntsToList)
                        If Not myGroupedList Is Nothing AndAlso myGroupedList.GroupCount > 0 Then
                            'Report durchführen
                            Dim myDT As DataTable = Me.createReportDataset(AcadDoc, TrAct, myGroupedList)

                            If Not myDT Is Nothing AndAlso myDT.Rows.Count > 0 Then DS.Tables.Add(myDT)
                        End If
                    End If

                    'Report 'raus schreiben
                    WriteDoc.AddElement(Me, DS.Tables.Count > 0, Me.ReportResultType, DS, Me.ReportHeader, Me.ReportDesc, Me.ReportMaxDetailLines, Nothing, Nothing, Nothing, Me.ReportScreenshotSizePercent)

                    ' The transaction is disposed and set to Nothing after Commit, so the Finally
                    ' block does not dispose it a second time.
                    TrAct.Commit()
                    TrAct.Dispose() : TrAct = Nothing

                    erg = True

                Catch ex As Exception
                    ' On failure the transaction reaches Finally uncommitted, so disposing it
                    ' there discards its changes.
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        MessageAdd2("Fehler bei Berichterstellung.", ex, MsgTypes.MT_ErrorCritical, False, Nothing)
                    Else
                        MessageAdd2("Error creating report.", ex, MsgTypes.MT_ErrorCritical, False, Nothing)
                    End If
                    erg = False
                Finally
                    If Not TrAct Is Nothing Then
                        TrAct.Dispose() : TrAct = Nothing
                    End If
                    If Not DocLock Is Nothing Then DocLock.Dispose()
                End Try
            Else
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MessageAdd2("Modul nicht aktiviert (" & TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").", Nothing, MsgTypes.MT_ErrorCritical, False, Nothing)
                Else
                    MessageAdd2("Module not activated (" & TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").", Nothing, MsgTypes.MT_ErrorCritical, False, Nothing)
                End If

                erg = False
            End If
        End With

        Return erg
    End Function

    ''' <summary>
    ''' Returns True only for entities with a measurable area that pass the inside/outside test;
    ''' anything without an area is not listed.
    ''' </summary>
    Overrides Function matchesToList(ByRef TrAct As Transaction, ByRef DBEnt As DBObject) As Boolean
        Dim erg As Boolean = True

        Try
            ' Entities with only an outline, and no area, keep this zero and stay invalid, so they
            ' are rejected rather than tested against MIN.
            Dim Entity_Area As Double = 0.0     'Defaultwert für Entity 'nur Umrisse' ohne Fläche o.ä.
            Dim valid_Entity_Area As Boolean = False

            Dim myCurv As Curve = TryCast(DBEnt, Curve)

            'geschlossene Kurven und Schraffuren haben eine Fläche
            If Not myCurv Is Nothing AndAlso (myCurv.EndParam > 0) AndAlso (myCurv.Closed) Then
                Entity_Area = myCurv.Area
                valid_Entity_Area = True
            ElseIf TypeOf DBEnt Is Hatch Then
                Dim myHa As Hatch = TryCast(DBEnt, Hatch)
                If Not myHa Is Nothing Then
                    Entity_Area = myHa.Area
                    valid_Entity_Area = True
                End If
            End If

            If valid_Entity_Area Then
                'Prüfung vornehmen
                Dim bIsInsideMinMax As Boolean = (Entity_Area >= pAreaMIN AndAlso Entity_Area <= pAreaMAX)

                ' The two rejecting branches cover inside-but-outside-wanted and
                ' outside-but-inside-wanted; every other combination falls to True.
                If bIsInsideMinMax AndAlso pAreaFilterInsideMinMax = False Then
                    erg = False
                ElseIf bIsInsideMinMax = False AndAlso pAreaFilterInsideMinMax = True Then
                    erg = False
                Else
                    erg = True
                End If
            Else
                erg = False
            End If

        Catch ex As Exception
            ' Any exception reading the area is reported and counted as no match, so one bad
            ' entity does not abort the caller.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                MessageAdd2("Fehler bei Evaluierung von Flächen.", ex, MsgTypes.MT_ErrorCritical, False, Nothing)
            Else
                MessageAdd2("Error evaluating invalid area data.", ex, MsgTypes.MT_ErrorCritical, False, Nothing)
            End If
            erg = False

        End Try

        Return erg
    End Function

#End Region

#Region "Properties"
    ''' <summary>
    ''' Shown in the property grid under Function-Details with a text editor. MIN is not checked
    ''' against MAX: with MIN 500 and MAX 100 no area is inside, so inside mode lists nothing and
    ''' outside mode lists every measurable entity.
    ''' </summary>
    <Category("Function-Details")>
    <Editor(GetType(CBoxToolsCAD.CBoxTypeConverters.FTextEditor), GetType(System.Drawing.Design.UITypeEditor))>
    <Browsable(True)>
    <DisplayName("Area MIN")>
    <Description("Lower limit for area to list the object. " & vbNewLine & "Untere Grenze der Fläche, ab wo gelistet werden soll.")>
    Property AreaMIN As Double
        Get
            Return pAreaMIN
        End Get
        Set(value As Double)
            ' A negative value raises a message box and leaves the previous bound unchanged
            ' instead of throwing.
            If value < 0 Then
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Für Area MIN nur Werte >= 0.00 zulässig")
                Else
                    MsgBox("Area MIN has to be >= 0.00")
                End If
            Else
                pAreaMIN = value
            End If
        End Set
    End Property
    <Category("Function-Details")>
    <Editor(GetType(CBoxToolsCAD.CBoxTypeConverters.FTextEditor), GetType(System.Drawing.Design.UITypeEditor))>
    <Browsable(True)>
    <DisplayName("Area MAX")>
    <Description("Upper limit for area to list the object. " & vbNewLine & "Obere Grenze der Fläche, bis wohin gelistet werden soll.")>
    Property AreaMAX As Double
        Get
            Return pAreaMAX
        End Get
        Set(value As Double)
            ' Same rule as AreaMIN: negative input is refused with a message, and the stored
            ' maximum keeps its previous value.
            If value < 0 Then
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Für Area MAX nur Werte >= 0.00 zulässig")
                Else
                    MsgBox("Area MAX has to be >= 0.00")
                End If
            Else
                pAreaMAX = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' The DefaultValue of True matches the initial value of the backing field, so the grid shows
    ''' True as unchanged.
    ''' </summary>
    <Browsable(True)>
    <DisplayName("Calculate inside Min/Max")>
    <DefaultValue(True)>
    <Description("TRUE: objects between Min and Max are listed / FALSE: objects outside Min and Max (lower than Min, bigger than Max) are listed" & vbNewLine &
                 "TRUE: Objekte mit Flächen zwischen Min und Max werden gelistet / FALSE: Objekte außerhalb Min und Max werden gelistet (also alle < Min und alle > Max)")>
    <Category("Function-Details")>
    Overridable Property AreaFilterInsideMinMax As Boolean
        Get
            Return pAreaFilterInsideMinMax
        End Get
        Set(value As Boolean)
            ' Any Boolean is accepted; matchesToList reads the new value on its next call.
            pAreaFilterInsideMinMax = value
        End Set
    End Property
#End Region

End Class
