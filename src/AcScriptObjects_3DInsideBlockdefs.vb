' Finds block definitions whose geometry does not lie flat at Z = 0 and writes them to the
' in-memory report buffer. executeFunction walks the block table and keeps ordinary block
' definitions only. It passes their IDs to the base class's getEntsToList. matchesToList is the
' per-object test that flags a block definition if any of its entities has extents with a Z beyond
' pToleranceZ. The matches are grouped, turned into one DataTable and handed to
' WriteDoc.AddElement. The display texts switch between German and English on LanguageCodeShort.
Imports System.IO
Imports System.ComponentModel
Imports System.Reflection
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports ACAD_OBJ2 = Autodesk.AutoCAD.Internal
Imports ACAD_UTL = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools

Imports CBoxExt.ResultExtensions.ResultExtensions
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOTools
Imports CBoxToolsCAD.CBoxDialogs

'''-------------------------------------------------------------------------------------
''' <summary>
''' class for specific CBox-Functionality
''' </summary>
''' <remarks></remarks>
'''-------------------------------------------------------------------------------------
<Serializable()>
Public Class AcScriptObjects_3DInsideBlockdefs
    Inherits CBoxBase_EntityList

#Region "Private Consts"

    ''' <summary>
    ''' Absolute Z values up to 1e-6 count as zero: a corner at Z = 0.0000005 is not flagged, one at
    ''' Z = 0.00001 is.
    ''' </summary>
    Private Const pToleranceZ As Double = 0.000001

#End Region 'Private Consts

#Region "Private Variables"

    ''' <summary>
    ''' Hidden from debugger variable windows; the values are exposed through TORTERIORegAppName
    ''' and TORTERIORegAppID.
    ''' </summary>
    <System.Diagnostics.DebuggerBrowsable(System.Diagnostics.DebuggerBrowsableState.Never)>
    Private _TORTERIORegAppName As String = "CBox_Advanced"

    ''' <summary>
    ''' Returned unchanged by TORTERIORegAppID; the name field is also shown in the "not activated"
    ''' message of executeFunction.
    ''' </summary>
    <System.Diagnostics.DebuggerBrowsable(System.Diagnostics.DebuggerBrowsableState.Never)>
    Private _TORTERIORegAppID As String = "5930"

    ''' <summary>
    ''' Backing fields for the three filter properties at the end of the class; the string setters
    ''' store trimmed values.
    ''' </summary>
    Private pLayerFilter As String = ""
    Private pObjectTypeFilter As String = ""
    ''' <summary>
    ''' Starts as True, which agrees with the DefaultValue(True) on ModelspaceOnly.
    ''' </summary>
    Private pModelSpaceOnly As Boolean = True

#End Region 'Private Variables

#Region "Public Properties"

    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            ' Case-insensitive prefix test: "de", "DE" or "de-AT" give German, any other code
            ' gives English; the same test recurs throughout the class.
            If (LanguageCodeShort.ToUpper.StartsWith("DE")) Then
                Return "Elemente 3D innerhalb Blockdefintionen bzw. Z ungleich 0"
            Else
                Return "Entities 3D inside block definitions or Z value <> 0.00"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If (LanguageCodeShort.ToUpper.StartsWith("DE")) Then
                Return AcScriptItemGroupName & ": " & ControlChars.NewLine & "Elemente 3D innerhalb Blockdefintionen bzw. Z ungleich 0"
            Else
                Return AcScriptItemGroupName & ": " & ControlChars.NewLine & "Entities 3D inside block definitions or Z value <> 0.00"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            ' The group name is looked up by LanguageCodeAsInt, so it follows the same language
            ' choice as the other texts.
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_DWGSTRUCTURE(LanguageCodeAsInt)
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            ' Always True, so the function is offered regardless of drawing state.
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            If (LanguageCodeShort.ToUpper.StartsWith("DE")) Then
                Return "Elemente 3D innerhalb Blockdefintionen bzw. Z ungleich 0"
            Else
                Return "Entities 3D inside block definitions or Z value <> 0.00"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Built line by line; the last paragraph tells the user that results only go to the memory
    ''' buffer and that a separate report function must be run afterwards to produce the document.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim myResult As String = ""
        If (LanguageCodeShort.ToUpper.StartsWith("DE")) Then
            myResult = "Diese Funktion prüft auf Existenz von Blockdefinitionen, deren Geometrie nicht auf Z=0 liegen bzw. Z-Größen <> 0 haben."
            myResult &= ControlChars.NewLine & "Blockdefinitionen und Anzahl der Vorkommen solcher Geometrie werden ausgegeben"
            myResult &= ControlChars.NewLine
            myResult &= ControlChars.NewLine & "Diese Funktion sammelt die Prüfergebnisse in einem Protokollbuffer (im Memory), um diese auszugeben, muss die Funktion '" & CBoxToolsCAD.CBoxConstants.CBoxGroupName_DWGSTRUCTURE(LanguageCodeAsInt) & " ==> Bericht erstellen/ausgeben (aus Protokollbuffer)' nachfolgend ausgeführt werden."
        Else
            myResult = "This function verifies the existence of block definitions containing geometry at Z <> 0.00 or having a Z-size <> 0.00."
            myResult &= ControlChars.NewLine & "Each of the blockdefinitions will be reported."
            myResult &= ControlChars.NewLine
            myResult &= ControlChars.NewLine & "This function stores the analyzation results in a protocoll buffer (in memory), to export them into a word-file you have to run function '" & CBoxToolsCAD.CBoxConstants.CBoxGroupName_DWGSTRUCTURE(LanguageCodeAsInt) & " ==> Report build/save (from protocoll buffer)' after this module here so you get the DOCX-file created."
        End If
        Return myResult
    End Function

    Public Overrides ReadOnly Property DateFunctionIntroduction As String
        Get
            Return "2024-05-30"
        End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2024-05-30"
        End Get
    End Property

    ''' <summary>
    ''' application-Name of the function to be shown inside NED
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property TORTERIORegAppName As String
        Get
            Return _TORTERIORegAppName
        End Get
    End Property

    ''' <summary>
    ''' the application ID number associated to the ISHregApp Property
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property TORTERIORegAppID As String
        Get
            Return _TORTERIORegAppID
        End Get
    End Property

#End Region 'Public Properties

#Region "Public Functions"

    ''' <summary>
    ''' OPTIONAL FUNCTION
    ''' to initialize AcScriptObjectsVB before calling the executeFunction(ByVal acDoc As Document) of the actual implementation
    ''' will be called in any case just before calling acScriptObject.executeFunction(ByVal acDoc As Document
    ''' </summary>
    ''' <param name="Path">path where the acScriptObject assembly file is located in</param>
    ''' <returns>TRUE (optional also FALSE) value --&gt; depends on the value the executeFunction becomes executed anyway</returns>
    ''' <remarks></remarks>
    Public Overrides Function initAssembly(Path As String) As Boolean
        ' Needs no setup, so it returns True; the Try sets nothing that can fail.
        Dim myResult As Boolean = False
        Try
            myResult = True
        Catch ex As Exception

        End Try
        Return myResult
    End Function

    ''' <summary>
    ''' CORE FUNCTION
    ''' function to be executed within this class object
    ''' build for easiness in backing values into command:
    ''' the call will be executed with the current (focused) Acad-document, no saving needed
    ''' </summary>
    ''' <returns>TRUE/FALSE if function executed successfully</returns>
    ''' <remarks></remarks>
    Public Overrides Function executeFunction(AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean
        'call the real code to execute
        Dim myResult As Boolean = True

        Dim myThisAssembly As Assembly = System.Reflection.Assembly.GetExecutingAssembly
        ' Activation gates all work; if it fails, no transaction is opened, a message with the
        ' reg-app name and assembly name is logged and False is returned.
        If (IsActivated(myThisAssembly)) Then
            'Start Transaction
            Dim TrAct As Transaction = Nothing
            Dim acLock As DocumentLock = Nothing
            Try
                'get myDBTransaction
                acLock = AcadDoc.LockDocument()
                TrAct = AcadDoc.Database.TransactionManager.StartTransaction()

                Dim myDataSet As New DataSet

                Dim myListOfEnts As List(Of myCheckItem)

                ' check, evaluate blockdefinitions and entities
                Dim myObjectsIdsBlockdefs As New ObjectIdCollection
                Dim myBlockTable As BlockTable = TrAct.GetObject(AcadDoc.Database.BlockTableId, OpenMode.ForRead)
                For Each bloid As ObjectId In myBlockTable
                    Dim myBlockTableRecord As BlockTableRecord = TrAct.GetObject(bloid, OpenMode.ForRead)
                    ' Skips a record if it is erased, if it comes from an external or overlay
                    ' reference, if it is a layout (model space and paper spaces), or if the block
                    ' table is a proxy; every other definition, anonymous ones included, is kept.
                    If (Not (Not myBlockTableRecord.IsErased AndAlso Not myBlockTable.IsAProxy AndAlso Not myBlockTableRecord.IsFromExternalReference AndAlso Not myBlockTableRecord.IsFromOverlayReference) OrElse myBlockTableRecord.IsLayout) Then
                        Continue For
                    End If
                    myObjectsIdsBlockdefs.Add(bloid)
                Next

                ' The base class receives only the kept definition IDs, so matchesToList sees
                ' BlockTableRecords rather than drawing entities.
                myListOfEnts = getEntsToList(AcadDoc, TrAct, myObjectsIdsBlockdefs)

                ' filter/select DBObjects based on certain properties --> which eventually need to fail initial check
                If (myListOfEnts IsNot Nothing AndAlso myListOfEnts.Count > 0) Then
                    Dim myListGrouped As CBoxBase_EntityList.myCheckItemsGrouped = getGroupedList(AcadDoc, TrAct, myListOfEnts)
                    If (myListGrouped IsNot Nothing AndAlso myListGrouped.GroupCount > 0) Then
                        Dim myDataTable As DataTable = createReportDataset(AcadDoc, TrAct, myListGrouped)
                        If (myDataTable IsNot Nothing AndAlso myDataTable.Rows.Count > 0) Then
                            myDataSet.Tables.Add(myDataTable)
                        End If
                    End If
                End If

                ' The second argument is False when no table was added, so a clean drawing is
                ' still recorded in the buffer, but with no detail rows.
                WriteDoc.AddElement(Me, myDataSet.Tables.Count > 0, ReportResultType, myDataSet, ReportHeader, ReportDesc, ReportMaxDetailLines,
                        Nothing, Nothing, Nothing, ReportScreenshotSizePercent)

                ' Nothing was opened for write, so committing only ends the transaction; clearing
                ' TrAct stops Finally from disposing it a second time.
                TrAct.Commit()
                TrAct.Dispose()
                TrAct = Nothing

                myResult = True
            Catch ex As Exception
                ' Any failure is logged and turns into False; the uncommitted transaction is then
                ' disposed in Finally, which discards it.
                If (LanguageCodeShort.ToUpper.StartsWith("DE")) Then
                    TORTERIOMessaging.MessageAdd2("Fehler bei Berichterstellung.", ex)
                Else
                    TORTERIOMessaging.MessageAdd2("Error creating report.", ex)
                End If
                myResult = False
            Finally
                If (TrAct IsNot Nothing) Then
                    TrAct.Dispose()
                    TrAct = Nothing
                End If
                If (acLock IsNot Nothing) Then
                    acLock.Dispose()
                End If
            End Try
        Else
            If (LanguageCodeShort.ToUpper.StartsWith("DE")) Then
                TORTERIOMessaging.MessageAdd2("Modul nicht aktiviert (" & Me.TORTERIORegAppName & "/" & Assembly.GetExecutingAssembly.GetName.Name & ").")
            Else
                TORTERIOMessaging.MessageAdd2("Module not activated (" & Me.TORTERIORegAppName & "/" & Assembly.GetExecutingAssembly.GetName.Name & ").")
            End If
            myResult = False
        End If

        Return myResult
    End Function

    ''' <summary>
    ''' CORE FUNCTION to be called within the executeFunctionOnList of the base class
    ''' -- has to be overridden by the specific function!
    ''' </summary>
    ''' <param name="TrAct">Current active transaction</param>
    ''' <param name="DBEnt">the entity to be evaluated</param>
    ''' <returns>Boolean to check if the entity passes the evaluation --&gt; add to the list</returns>
    ''' <remarks></remarks>
    Public Overrides Function matchesToList(ByRef TrAct As Transaction,
                            ByRef DBEnt As DBObject) As Boolean
        ' Objects that are not block definitions, or have no out-of-plane entity, keep this False.
        Dim myResult As Boolean = False

        Try
            ' simply check specific properties of the DBObjects and return TRUE to add to list
            Dim myPnt1 As Autodesk.AutoCAD.Geometry.Point3d = Nothing
            Dim myPnt2 As Autodesk.AutoCAD.Geometry.Point3d = Nothing
            ' TryCast gives Nothing for any other object type, so the loop is skipped and False
            ' returned.
            Dim myDBBlockTableRecord As BlockTableRecord = TryCast(DBEnt, BlockTableRecord)
            If (myDBBlockTableRecord IsNot Nothing) Then
                For Each myObjId As ObjectId In myDBBlockTableRecord
                    ' Invalid or erased IDs in the definition are passed over rather than opened.
                    If (Not myObjId.IsValid) OrElse (myObjId.IsErased) Then Continue For
                    ' Objects in the definition that are not entities are ignored.
                    Dim myEnt As Entity = TryCast(TrAct.GetObject(myObjId, OpenMode.ForRead), Entity)
                    If (myEnt IsNot Nothing) Then
                        ' Entities whose extents cannot be determined do not count either way.
                        If (ACAD_UTL.getObjectExtents(myEnt, myPnt1, myPnt2)) Then
                            ' Checking both corners covers geometry above and below the plane. A
                            ' line from (0,0,0) to (10,0,0.5) has max Z 0.5 > 1e-6 and is flagged.
                            ' Corners at Z -0.0000002 and 0.0000004 both stay within tolerance, so
                            ' that entity passes.
                            If (Math.Abs(myPnt1.Z) > pToleranceZ OrElse Math.Abs(myPnt2.Z) > pToleranceZ) Then
                                myResult = True
                                ' One offending entity is enough, so the scan stops at the first
                                ' hit.
                                Exit For
                            End If
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            ' An error while reading an entity is logged; the method then returns the result found
            ' so far, False unless a hit was already recorded.
            If (LanguageCodeShort.ToUpper.StartsWith("DE")) Then
                TORTERIOMessaging.MessageAdd2("Fehler bei Evaluierung von Element.", ex)
            Else
                TORTERIOMessaging.MessageAdd2("Error evaluating entity.", ex)
            End If
        End Try
        Return myResult
    End Function

#End Region 'Public Functions

#Region "Public Properties (Export as Function Parameters)"

    ''' <summary>
    ''' Hidden from the property grid through Browsable(False); the Description lists several
    ''' patterns separated by ';'.
    ''' </summary>
    <Browsable(False)>
    <DisplayName("Layername-Filter")>
    <CategoryAttribute("Function-Details: Filter Selection")>
    <Description("This defines a filter for just specific layers for object-selection " &
                 "(wildchar allowed, multiple names to be separated with ';'). " & ControlChars.NewLine &
                 "Dieser Filter definiert bestimmte Layer, dessen Objekte zu prüfen sind " &
                 "(Wildchar zulässig, Mehrfachangaben mit Strichpunkt ';' getrennt).")>
    <Editor(GetType(CBoxToolsCAD.CBoxTypeConverters.FTextEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Public Overrides Property LayerFilter As String
        Get
            Return pLayerFilter
        End Get
        Set(value As String)
            ' Leading and trailing blanks are removed; assigning Nothing raises a
            ' NullReferenceException from Trim.
            pLayerFilter = value.Trim
        End Set
    End Property

    ''' <summary>
    ''' Hidden like LayerFilter and also trimmed on assignment.
    ''' </summary>
    <Browsable(False)>
    <DisplayName("ObjectType-Filter")>
    <CategoryAttribute("Function-Details: Filter Selection")>
    <Description("This defines a filter for just specific object-types (e.g. INSERT,*LINE*) " &
                 "for object-selection " &
                 "(wildchar allowed, multiple names to be separated with ';'). " & ControlChars.NewLine &
                 "Dieser Filter definiert bestimmte Objekttypen (z.B. INSERT,*LINE*), dessen Objekte zu prüfen sind " &
                 "(Wildchar zulässig, Mehrfachangaben mit Strichpunkt ';' getrennt).")>
    <Editor(GetType(CBoxToolsCAD.CBoxTypeConverters.FTextEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Public Overrides Property ObjectTypeFilter As String
        Get
            Return pObjectTypeFilter
        End Get
        Set(value As String)
            pObjectTypeFilter = value.Trim
        End Set
    End Property

    <Browsable(False)>
    <DisplayName("Modelspace only")>
    <CategoryAttribute("Function-Details: Filter Selection")>
    <DefaultValue(True)>
    <Description("Only objects in model-space" & ControlChars.NewLine &
                 "Nur Objekte im Modellbereich")>
    Public Overridable Shadows Property ModelspaceOnly As Boolean
        Get
            Return pModelSpaceOnly
        End Get
        Set(value As Boolean)
            pModelSpaceOnly = value
        End Set
    End Property

#End Region 'Public Properties (Export as Function Parameters)

End Class
