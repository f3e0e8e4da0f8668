' Builds a report entry from a LISP-style SSGET filter string. executeFunction turns the
' SSGetFilterStr text into a result buffer through getSSgetFilter and selects every matching
' object in the drawing with Editor.SelectAll. Inside one transaction, the selection then goes
' through the inherited pipeline getEntsToList, getGroupedList and createReportDataset. The
' resulting table is passed to WriteDoc.AddElement, which collects the report entry. The inherited
' layer, type and model-space filters are hidden from the property grid because the LISP filter
' alone decides what is selected.
Option Explicit On
Option Infer On
Imports System.ComponentModel
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime


Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools

<Serializable()>
Public Class AcScriptObjects_DWGSTRUCTURE_LispSelection : Inherits CBoxBase_EntityList

    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            ' The short language code is upper-cased before the prefix test, so "de" and "DE" both
            ' give the German text and any other code gives English; the same test recurs in the
            ' other text members and messages.
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "LISP-Selektion bilden"
            Else
                Return "LISP-Selection create"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return AcScriptItemGroupName & ": " & vbNewLine & "LISP-Selektion bilden"
            Else
                Return AcScriptItemGroupName & ": " & vbNewLine & "LISP-Selection create"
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
                Return "LISP-Selektion bilden"
            Else
                Return "LISP-Selection create"
            End If
        End Get
    End Property

    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim tmpDescription As String = ""
        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
            tmpDescription = "Diese Funktion erzeugt eine Selektion basierend auf eine LISP-Selektion wie diese in SSGET verwendet würde."
            tmpDescription &= vbNewLine
            tmpDescription &= vbNewLine & "Als Filterstring wird gleicher Syntax verwendet, wie LISP über das Statement"
            tmpDescription &= vbNewLine & "(entget (car (entsel)))"
            tmpDescription &= vbNewLine & "die Objektinformationen retourniert, z.B. wird mit diesem Filter:"
            tmpDescription &= vbNewLine & "(0 . ""*LINE*"")(8 . ""0,1,2"")"
            tmpDescription &= vbNewLine & "alles selektiert, was als Objektname 'LINE' entält und auf Layer 0 oder 1 oder 2 liegt."
        Else
            tmpDescription = "This function creates a selection-set based on LISP like used for SSGET."
            tmpDescription &= vbNewLine
            tmpDescription &= vbNewLine & "The filter-string is the same as this LISP statement returns from a selected object:"
            tmpDescription &= vbNewLine & "(entget (car (entsel)))"
            tmpDescription &= vbNewLine & "E.g. setting the filter to that string:"
            tmpDescription &= vbNewLine & "(0 . ""*LINE*"")(8 . ""0,1,2"")"
            tmpDescription &= vbNewLine & "means: select everything that contains 'LINE' in the objectname (like LINE, POLYLINE, 3DPOLYLINE, LWPOLYLINE) staying on Layer 0 or 1 or 2."
        End If
        Return tmpDescription
    End Function

    Public Overrides ReadOnly Property DateFunctionIntroduction As String
        Get
            Return "2020-04-12"
        End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2022-08-30"
        End Get
    End Property

    Public Overrides ReadOnly Property TORTERIORegAppName As String = "CBox_Advanced"
    Public Overrides ReadOnly Property TORTERIORegAppID As String = "5930"

    ''' <summary>
    ''' Nothing here can throw, so the method always reports success and no preparation is needed
    ''' before executeFunction.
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
    ''' Returns False when the module is not activated, the filter is empty, or parsing, selecting
    ''' or reporting throws; a valid filter that matches nothing leaves the result True and adds no
    ''' report entry at all.
    ''' </summary>
    Public Overrides Function executeFunction(AcadDoc As Document) As Boolean
        Dim cStatus As Boolean = True

        ' The activation check uses the executing assembly, and the not-activated message below
        ' names that assembly together with the registration app name.
        If IsActivated(System.Reflection.Assembly.GetExecutingAssembly) Then

            'parameter check
            If cStatus Then
                ' An empty filter is rejected before any database work, because with no filter
                ' pairs SelectAll would take every object in the drawing.
                If String.IsNullOrEmpty(pSSGetFilterStr) Then
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        MessageAdd2("Kein Filter angegeben, Funktion abgebrochen.")
                    Else
                        MessageAdd2("No filter defined, function cancelled.")
                    End If
                    cStatus = False
                End If
            End If

            Dim AcadResBuf As ResultBuffer

            If cStatus Then

                Dim TrAct As Transaction = Nothing
                Try

                    ' A filter string that cannot be parsed, or gives no filter pairs, throws
                    ' here and is reported below, so SelectAll never runs without a restriction.
                    AcadResBuf = getSSgetFilter(AcadDoc.Database, pSSGetFilterStr)
                    If AcadResBuf Is Nothing OrElse AcadResBuf.AsArray.Length = 0 Then
                        Throw New Exception("Syntax error in LISP-FilterString")
                    End If

                    ' Each typed value from the buffer becomes one filter pair; for example (0 .
                    ' "*LINE*")(8 . "0") yields the entity-type code 0 and the layer code 8, and
                    ' an object must satisfy both.
                    Dim AcadSS_Filter As New SelectionFilter(AcadResBuf.AsArray)

                    Dim ResultSelectAll As PromptSelectionResult
                    ' SelectAll searches the whole drawing without user interaction, so the filter
                    ' pairs are the only restriction on the result.
                    ResultSelectAll = AcadDoc.Editor.SelectAll(AcadSS_Filter)
                    ' A cancelled or failed selection, or one with no object ids, skips the report
                    ' and the transaction entirely.
                    If ResultSelectAll IsNot Nothing AndAlso ResultSelectAll.Status = PromptStatus.OK AndAlso ResultSelectAll.Value IsNot Nothing AndAlso ResultSelectAll.Value.GetObjectIds().Length > 0 Then

                        'init

                        Dim DsReport As New DataSet
                        ' The transaction opens only after a non-empty selection, and the three
                        ' helper calls below share it to read the selected objects.
                        TrAct = AcadDoc.Database.TransactionManager.StartTransaction()

                        ' Each stage is guarded: an empty item list, no groups or a table without
                        ' rows leaves the data set without tables instead of adding an empty one.
                        Dim myCheckItemList As List(Of CBoxBase_EntityList.myCheckItem) = getEntsToList(AcadDoc, TrAct, ResultSelectAll.Value)

                        If myCheckItemList IsNot Nothing AndAlso myCheckItemList.Count > 0 Then

                            Dim myCheckItemsGrp As CBoxBase_EntityList.myCheckItemsGrouped = getGroupedList(AcadDoc, TrAct, myCheckItemList)

                            If myCheckItemsGrp IsNot Nothing AndAlso myCheckItemsGrp.GroupCount > 0 Then

                                Dim DtReport As DataTable = createReportDataset(AcadDoc, TrAct, myCheckItemsGrp)

                                If DtReport IsNot Nothing AndAlso DtReport.Rows.Count > 0 Then
                                    DsReport.Tables.Add(DtReport)
                                End If

                            End If

                        End If

                        ' The second argument tells whether anything was found; it is False when
                        ' the helpers produced no rows, but the element is still written so the
                        ' report shows the check.
                        WriteDoc.AddElement(Me, DsReport.Tables.Count > 0, ReportResultType, DsReport, ReportHeader, ReportDesc, ReportMaxDetailLines, Nothing, Nothing, Nothing, ReportScreenshotSizePercent)

                        'close 'n clean
                        TrAct.Commit()
                        ' Setting the variable to Nothing after disposing keeps the Finally block
                        ' from disposing the committed transaction a second time.
                        TrAct.Dispose()
                        TrAct = Nothing

                        cStatus = True
                    End If

                Catch ex As Exception
                    ' Parse errors, including the syntax error thrown above for an empty buffer,
                    ' land here with the exception attached to the message.
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        MessageAdd2("Fehler bei Selektion von Objekten.", ex)
                    Else
                        MessageAdd2("Error creating selection set.", ex)
                    End If
                    cStatus = False

                Finally
                    ' After an exception the transaction is still open and uncommitted here, so
                    ' disposing it discards any changes made through it.
                    If TrAct IsNot Nothing Then
                        TrAct.Dispose()
                        TrAct = Nothing
                    End If
                    ' The result buffer is released whether or not the selection succeeded.
                    If AcadResBuf IsNot Nothing Then AcadResBuf.Dispose()
                End Try
            End If

        Else
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                MessageAdd2("Modul nicht aktiviert (" & TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly().GetName().Name & ").")
            Else
                MessageAdd2("Module not activated (" & TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly().GetName().Name & ").")
            End If
            cStatus = False
        End If

        Return cStatus

    End Function

    ''' <summary>
    ''' Accepts every object passed in, so the selection filter is what narrows the list.
    ''' </summary>
    Public Overrides Function matchesToList(ByRef TrAct As Transaction, ByRef DBEnt As DBObject) As Boolean
        Return True
    End Function


    <Browsable(True)>
    <Category("Function-Details: Filter Selection")>
    <Description("LISP Filterstring according to ssget function. like: (0 . ""*LINE*"")(8 . ""0"") to select all objects like ""*LINE*"" on layer ""0"", these are the same pairs in parantheses as command (entget (car (entsel))) returns from an object." & vbNewLine & "LISP Filterstring wie SSGET-Funktion in LISP, z.B. (0 . ""*LINE*"")(8 . ""0"") um alle Objekte vom Typ *LINE* auf Layer 0 zu selektieren. Dieses sind die gleichen Wertepaare in Klammern, die der Lispbefehl (entget (car (entsel))) von einem Objekt retourniert.")>
    <DisplayName("LISP Filter")>
    Public Property SSGetFilterStr As String
        Get
            Return pSSGetFilterStr
        End Get
        Set(value As String)
            pSSGetFilterStr = value
        End Set
    End Property
    ''' <summary>
    ''' These inherited filters are hidden from the property grid, since the LISP filter takes their
    ''' place.
    ''' </summary>
    <Browsable(False)>
    Public Overrides Property LayerFilter As String
    <Browsable(False)>
    Public Overrides Property ObjectTypeFilter As String
    <Browsable(False)>
    Public Overrides Property ModelspaceOnly As Boolean

    ''' <summary>
    ''' Starts empty, so a newly created instance refuses to run until a filter is entered.
    ''' </summary>
    Private pSSGetFilterStr As String = ""
    Private pGroupByType As Boolean = True
    Private pGroupByLayer As Boolean = True
End Class
