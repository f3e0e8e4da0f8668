' Collects model-space AutoCAD entities that match, or with the invert flags deliberately fail, an
' element-type and layer filter, and records them as a report element in the in-memory report
' buffer. The three private settings are edited through property-grid properties and read by
' executeFunction. executeFunction locks the document, opens a transaction, and translates the
' settings into a DXF selection filter for Editor.SelectAll. It then runs the inherited
' getEntsToList, getGroupedList and createReportDataset stages on the result, and ends with
' WriteDoc.AddElement. matchesToList accepts everything, so the selection filter alone decides
' which entities are listed.
#Region "IMPORTS"
Option Strict Off

Imports System.Data
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices

Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOTools.TORTERIOAcadConn
Imports TORTERIO.TORTERIOTools.TORTERIOStringLib
Imports TORTERIO.CBox.CBoxToolsCAD.CBoxGrafLib
Imports TORTERIO.CBox.CBoxToolsCAD.CBoxConstants

#End Region

''' <summary>
''' [AcScriptObjects_WrongElementOnLayer] [v.0.9.0] [status: testing]
''' Lists the objects which match (or, inverted, do not match) the object-type and layer filter.
''' </summary>
<Serializable()>
Public Class AcScriptObjects_WrongElementOnLayer
	Inherits CBoxBase_EntityList

#Region "define public properties necessary for the application."

#Region "public properties"

	''' <summary>
	''' The name depends only on whether the short language code starts with "DE", compared
	''' case-insensitively. Any other code, including an empty one, gives the English text.
	''' </summary>
	Public Overrides ReadOnly Property AcScriptItemName As String
		Get
			If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
				Return "Elementtyp-zu-Layer Zuordnungsprüfung"
			Else
				Return "Objecttype-to-layer assignment check"
			End If
		End Get
	End Property
	''' <summary>
	''' The description is the group name followed by a line break and the language-specific text.
	''' </summary>
	Public Overrides ReadOnly Property AcScriptItemDescription As String
		Get
			If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
				Return AcScriptItemGroupName & ": " & vbNewLine & "Listet Objekte, welche dem Objekt-/Layerfilter entsprechen oder welche entgegen dem Layerfilter gesetzt sind."
			Else
				Return AcScriptItemGroupName & ": " & vbNewLine & "List of objects, which match the object to layer filter, or which do not match this filter."
			End If

		End Get
	End Property
	Public Overrides ReadOnly Property AcScriptItemGroupName As String
		Get
			' The group name comes from the shared group-name source, indexed by the numeric
			' language code, so it follows the same language switch as the other texts.
			Return CBoxGroupName_DWGSTRUCTURE(CBoxBase.LanguageCodeAsInt)
		End Get
	End Property
	Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
		Get
			Return True
		End Get
	End Property
	'must be the same on both acscript method and inherited property from CBoxBase
	Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
		Get
			If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
				Return "Elementtyp-zu-Layer Zuordnungsprüfung"
			Else
				Return "Objecttype-to-layer assignment check"
			End If

		End Get
	End Property

	''' <summary>
	''' Builds the text line by line with vbNewLine. Both languages end by naming the
	''' report-building function, because this function only fills the buffer and writes no file
	''' itself.
	''' </summary>
	Public Overrides Function AcScriptItemDescriptionsLong() As String
		Dim myResult As String = ""
		If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
			myResult = "Diese Funktion ermittelt Objekte, die richtig oder falsch (invertiert) der Objekttyp-/Layer-Filterung entsprechen."
			myResult &= vbNewLine & "Grundlegend listet die Funktion die Elemente, die dem Objekttyp und Layerfilter entsprechen."
			myResult &= vbNewLine & "Wird 'Object-type invert' akviert, werden alle Elemente ermittelt, die auf dem Layer liegen, aber nicht dem selektieren Objekttyp entsprechen."
			myResult &= vbNewLine & "Wird 'Layerfilter invert' aktiviert, dann die Elemente, die auf einem anderen als dem hier definierten Layerfilter liegen."
			myResult &= vbNewLine
			myResult &= vbNewLine & "Diese Funktion sammelt die Prüfergebnisse in einem Protokollbuffer (im Memory), um diese auszugeben, muss die Funktion '" & CBoxGroupName_DWGSTRUCTURE(CBoxBase.LanguageCodeAsInt) & " ==> Bericht erstellen/ausgeben (aus Protokollbuffer)' nachfolgend ausgeführt werden."
		Else
			myResult = "This function counts the number of objects which match the object-/layer-filter (or which don't ... invert)."
			myResult &= vbNewLine & "In general this function lists objects which match the object-type as well as the layer-filter."
			myResult &= vbNewLine & "If 'Object-type invert' is activated, then objects which are not matching to the selected object are counted. Same for layer-filter invert, objects are counted, which do not match to the selected layer-filter."
			myResult &= vbNewLine
			myResult &= vbNewLine & "This function stores the analyzation results in a protocoll buffer (in memory), to export them into a word-file you have to run function '" & CBoxGroupName_DWGSTRUCTURE(CBoxBase.LanguageCodeAsInt) & " ==> Report build/save (from protocoll buffer)' after this module here so you get the DOCX-file created."

		End If
		Return myResult
	End Function


	Public Overrides ReadOnly Property DateFunctionLastUpdate As String
		Get
			Return "2020-05-07"
		End Get
	End Property

#End Region

	''' <summary>
	''' [initAssembly] [v.2.0.7] [status: testing] [date: 2018-02-20]
	''' Initializes the assembly.
	''' </summary>
	''' <param name="Path"></param>
	''' <returns></returns>
	Public Overrides Function initAssembly(ByVal Path As String) As Boolean
		' Returns True once the Try block runs, and performs no setup with Path.
		Dim myResult As Boolean = False
		Try
			myResult = True
		Catch ex As System.Exception

		End Try
		Return myResult
	End Function


	''' <summary>
	'''  [v.0.9.0.] [status: testing] [date: 2017-02-13]
	'''  This is the main function for CHECKBOX Acad LISP access
	''' </summary>
	''' <param name="AcadDoc"></param>
	''' <returns></returns>
	Public Overrides Function executeFunction(ByVal AcadDoc As Document) As Boolean

		' Starts as True, so an empty selection still returns True, although no report element is
		' written.
		Dim myReturn As Boolean = True


		' Declared outside the Try so that Finally can release whatever was actually acquired.
		Dim myDocLock As DocumentLock = Nothing
		Dim myTranS As Transaction = Nothing

		Try
			myDocLock = AcadDoc.LockDocument

			' One transaction is shared by all three list and report stages below.
			myTranS = AcadDoc.Database.TransactionManager.StartTransaction


			' Maps the element type to a DXF type-name pattern. Any type not listed keeps "*". The
			' open and closed polyline variants share "*POLYLINE", which matches POLYLINE and
			' LWPOLYLINE, and are told apart later through group 70. The HatchSolid value here is
			' never used, because its branch writes its own terms.
			Dim ObjectTypeFilterAsString As String = "*"
			Select Case pElementTyp
				Case CheckBase.ElementTypes.Bemassung
					ObjectTypeFilterAsString = "DIMENSION"
				Case CheckBase.ElementTypes.Block
					ObjectTypeFilterAsString = "INSERT"
				Case CheckBase.ElementTypes.Hatch
					ObjectTypeFilterAsString = "HATCH"
				Case CheckBase.ElementTypes.HatchSolid
					ObjectTypeFilterAsString = "HATCHSOLID"
				Case CheckBase.ElementTypes.Polyline
					ObjectTypeFilterAsString = "*POLYLINE"
				Case CheckBase.ElementTypes.PolylineClosed
					ObjectTypeFilterAsString = "*POLYLINE"
				Case CheckBase.ElementTypes.PolylineOpen
					ObjectTypeFilterAsString = "*POLYLINE"
				Case CheckBase.ElementTypes.Solid
					ObjectTypeFilterAsString = "SOLID"
				Case CheckBase.ElementTypes.Spline
					ObjectTypeFilterAsString = "SPLINE"
				Case CheckBase.ElementTypes.Text
					ObjectTypeFilterAsString = "*TEXT"
			End Select


			'build Selection Filter
			Dim mySelectFilter As New ResultBuffer
			' Group 410 with "Model" limits the selection to model space, so paper-space entities
			' are never reported.
			mySelectFilter.Add(New TypedValue(410, "Model"))
			If pElementTyp = CheckBase.ElementTypes.PolylineClosed OrElse
				pElementTyp = CheckBase.ElementTypes.PolylineOpen Then

				' Closed polylines with inversion and open polylines without inversion need
				' the same filter: everything except closed polylines (for open ones, of the
				' polylines only).
				If (pElementTyp = CheckBase.ElementTypes.PolylineClosed AndAlso
				 pInvertElementType = True) OrElse
				 (pElementTyp = CheckBase.ElementTypes.PolylineOpen AndAlso
				  pInvertElementType = False) Then
					'open polylines (or closed ones inverted): exclude the closed polylines with the NOT-AND-statement

					If pElementTyp = CheckBase.ElementTypes.PolylineOpen Then mySelectFilter.Add(New TypedValue(0, "*POLYLINE"))
					' The NOT-AND removes entities that are polylines with the closed bit set. For
					' inverted closed polylines there is no leading type term, so lines, circles
					' and open polylines all pass. For open polylines the preceding "*POLYLINE"
					' term keeps only polylines.
					mySelectFilter.Add(New TypedValue(-4, "<NOT"))
					mySelectFilter.Add(New TypedValue(-4, "<AND"))
					mySelectFilter.Add(New TypedValue(0, "*POLYLINE"))
					' The "&" operator tests the following group-70 value bitwise. For example,
					' flags 129 pass because 129 And 1 = 1, while flags 128 fail.
					mySelectFilter.Add(New TypedValue(-4, "&"))
					mySelectFilter.Add(New TypedValue(70, 1)) 'closed
					mySelectFilter.Add(New TypedValue(-4, "AND>"))
					mySelectFilter.Add(New TypedValue(-4, "NOT>"))

				Else
					'closed polylines (or open ones inverted): select the closed polylines directly
					mySelectFilter.Add(New TypedValue(0, "*POLYLINE"))
					' This branch also serves inverted open polylines, which yields the closed
					' polylines. Closed non-inverted polylines reach the same terms.
					mySelectFilter.Add(New TypedValue(-4, "&"))
					mySelectFilter.Add(New TypedValue(70, 1)) 'closed
				End If

			ElseIf pElementTyp = CheckBase.ElementTypes.HatchSolid Then


				' Inverted, the NOT-AND removes only hatches whose pattern name (group 2) is SOLID
				' or _SOLID. Non-hatch entities and patterned hatches remain.
				If pInvertElementType = True Then
					'everything but the solid hatches, with the NOT-AND-statement as for the polylines

					mySelectFilter.Add(New TypedValue(-4, "<NOT"))
					mySelectFilter.Add(New TypedValue(-4, "<AND"))
					mySelectFilter.Add(New TypedValue(0, "HATCH"))
					mySelectFilter.Add(New TypedValue(2, "SOLID,_SOLID")) 'seems #SOLID selects all hatches, because they are solid, independant to this flag
					mySelectFilter.Add(New TypedValue(-4, "AND>"))
					mySelectFilter.Add(New TypedValue(-4, "NOT>"))


				Else

					'all solid hatches
					mySelectFilter.Add(New TypedValue(0, "HATCH"))
					' The comma inside the value means either pattern name matches.
					mySelectFilter.Add(New TypedValue(2, "SOLID,_SOLID"))
				End If
			Else
				If pInvertElementType Then
					' The "~" prefix negates the wildcard, so "~INSERT" selects every type except
					' block references. For an unlisted type the pattern becomes "~*", which
					' matches no type.
					mySelectFilter.Add(New TypedValue(0, "~" & ObjectTypeFilterAsString))
				Else
					mySelectFilter.Add(New TypedValue(0, ObjectTypeFilterAsString))
				End If
			End If


			' ";" and "," are both accepted as separators; each piece becomes its own layer
			' term, trimmed. For example, "A; B,C" gives three terms.
			Dim myLayerFilters() As String = If(LayerFilter = "", "*", LayerFilter).Replace(";", ",").Split(",").Select(Function(s) s.Trim).ToArray

			' Inverted, the entity's layer must fail every pattern. For example, "A,B" becomes
			' "~A" AND "~B". With an empty LayerFilter this becomes "~*", and nothing is selected.
			If pInvertLayer = True Then
				'filter for each layer just once 
				mySelectFilter.Add(New TypedValue(-4, "<AND"))
				For Each myLayer As String In myLayerFilters
					mySelectFilter.Add(New TypedValue(8, "~" & myLayer)) 'if invers -> add ~ in front of layer name
				Next
				mySelectFilter.Add(New TypedValue(-4, "AND>"))
			Else
				'normal operation, any of the layers
				mySelectFilter.Add(New TypedValue(-4, "<OR"))
				' Not inverted, a layer matching any one pattern is enough. Each pattern can
				' itself contain wildcards.
				For Each myLayer As String In myLayerFilters
					mySelectFilter.Add(New TypedValue(8, myLayer))
				Next
				mySelectFilter.Add(New TypedValue(-4, "OR>"))
			End If


			'Create the Selection Set for all DWG-elements
			Dim mySelectionFilter As New SelectionFilter(mySelectFilter.AsArray)
			' SelectAll scans the whole database without prompting the user. When nothing matches,
			' the status is not OK and the block below is skipped.
			Dim mySelection As PromptSelectionResult = AcadDoc.Editor.SelectAll(mySelectionFilter)
			If mySelection IsNot Nothing AndAlso
				mySelection.Status = PromptStatus.OK AndAlso
				Not mySelection.Value Is Nothing AndAlso
				mySelection.Value.GetObjectIds.Length > 0 Then



				Dim myDataSet As New System.Data.DataSet
				' Each stage is only fed the previous output when that output is non-empty. An
				' empty stage leaves the DataSet without tables.
				Dim myCheckedList As List(Of myCheckItem) = Me.getEntsToList(AcadDoc, myTranS, mySelection.Value)
				If Not myCheckedList Is Nothing AndAlso
				   myCheckedList.Count > 0 Then
					Dim myCheckedList_Grouped As myCheckItemsGrouped = Me.getGroupedList(AcadDoc, myTranS, myCheckedList)
					If Not myCheckedList_Grouped Is Nothing AndAlso
						myCheckedList_Grouped.GroupCount > 0 Then
						Dim myReportDataTable As DataTable = Me.createReportDataset(AcadDoc, myTranS, myCheckedList_Grouped)
						If Not myReportDataTable Is Nothing AndAlso
						myReportDataTable.Rows.Count > 0 Then myDataSet.Tables.Add(myReportDataTable)
					End If
				End If
				' Called even when no table was added. In that case the second argument is False,
				' so the buffer still receives an entry for this check.
				WriteDoc.AddElement(Me, myDataSet.Tables.Count > 0, ReportResultType, myDataSet,
											 ReportHeader, ReportDesc, ReportMaxDetailLines, Nothing, Nothing, Nothing, ReportScreenshotSizePercent)

				' Setting the field to Nothing after Dispose stops Finally from disposing the
				' transaction a second time.
				myTranS.Commit()
				myTranS.Dispose() : myTranS = Nothing


				myReturn = True
			End If

		Catch ex As System.Exception
			' Exceptions are reported through the messaging helper with the item name, and the
			' method returns False instead of propagating.
			MessageAdd2("Error in " & AcScriptItemName, ex, MsgTypes.Err, False, Nothing)
			myReturn = False

		Finally
			' On the empty-selection and exception paths the transaction was never committed, so
			' disposing it here aborts it.
			If Not myTranS Is Nothing Then myTranS.Dispose()
			If Not myDocLock Is Nothing Then myDocLock.Dispose()

		End Try

		Return myReturn


	End Function


	''' <summary>
	''' [AcScriptObjects_WrongElementOnLayer.matchesToList] [v.0.9.0] [status: testing] [date: 2020-05-07]
	''' every selected entity matches, the filtering is done by the selection filter
	''' </summary>
	''' <param name="TrAct"></param>
	''' <param name="DBEnt"></param>
	''' <returns></returns>
	Public Overrides Function matchesToList(ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, ByRef DBEnt As Autodesk.AutoCAD.DatabaseServices.DBObject) As Boolean
		' Always True, because SelectAll has already applied all type and layer criteria.
		Return True
	End Function

#Region "Properties for Function"

	'''''''''''''''''''' my properties '''''''''''''''''''''''''''''''''''''''''''''''''

	Private pElementTyp As CheckBase.ElementTypes = CheckBase.ElementTypes.Polyline
	''' <summary>
	''' When True, the layer patterns are combined as AND of negations instead of OR.
	''' </summary>
	Private pInvertLayer As Boolean = False
	''' <summary>
	''' When True, the element-type criterion is negated. For the polyline and solid-hatch types
	''' this is done through NOT-AND groups.
	''' </summary>
	Private pInvertElementType As Boolean = False

#Region "not needed ..."

	''' <summary>
	''' Hidden from the property grid, because executeFunction builds the type criterion from
	''' ElementTyp and never reads this property.
	''' </summary>
	<Browsable(False)>
	Public Overrides Property ObjectTypeFilter As String

#End Region

	'LayerFilter is defined in CBoxBase_EntityList
	<Browsable(True)>
	<DisplayName("Object-type")>
	<Description("Type of Object / Art von Element")>
	<Category("Function-Details: Filter Selection")>
	Public Property ElementTyp As CheckBase.ElementTypes
		Get
			' Read only when executeFunction builds the filter, so a change takes effect on the
			' next run.
			Return pElementTyp
		End Get
		Set(value As CheckBase.ElementTypes)
			pElementTyp = value
		End Set
	End Property

	<Browsable(True)>
	<DisplayName("Layer invert")>
	<Description("Invert layer-filter / Layerfilter invertieren")>
	<Category("Function-Details: Filter Selection")>
	Public Property InvertLayer As Boolean
		Get
			Return pInvertLayer
		End Get
		Set(value As Boolean)
			pInvertLayer = value
		End Set
	End Property

	<Browsable(True)>
	<DisplayName("Object-type invert")>
	<Description("Invert object type / Elementtyp invertieren")>
	<Category("Function-Details: Filter Selection")>
	Public Property InvertElementType As Boolean
		Get
			Return pInvertElementType
		End Get
		Set(value As Boolean)
			pInvertElementType = value
		End Set
	End Property

#End Region


#End Region

End Class
