Imports System.IO
Imports System.ComponentModel
Imports System.Reflection
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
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
<Serializable()>
Public Class AcScriptObjects_DWGSTRUCTURE_Block_wo_Attributes
    Inherits CBoxBase_EntityList

#Region "Private Variables"

    ''' <summary>
    ''' Default "*" checks every block name.
    ''' </summary>
    Private pBlockNames As String = "*"

#End Region 'Private Variables

#Region "Public Properties"

    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            If (LanguageCodeShort.ToUpper.StartsWith("DE")) Then
                Return "Blöcke ohne Attribute"
            Else
                Return "Blocks without attributes"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If (LanguageCodeShort.ToUpper.StartsWith("DE")) Then
                Return AcScriptItemGroupName & ": " & ControlChars.NewLine & "Blöcke ohne Attribute"
            Else
                Return AcScriptItemGroupName & ": " & ControlChars.NewLine & "Blocks without attributes"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_DWGSTRUCTURE(LanguageCodeAsInt)
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            If (LanguageCodeShort.ToUpper.StartsWith("DE")) Then
                Return "Blöcke ohne Attribute"
            Else
                Return "Blocks without attributes"
            End If
        End Get
    End Property

    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim myResult As String = ""
        If (LanguageCodeShort.ToUpper.StartsWith("DE")) Then
            myResult = "Diese Funktion ermittelt Blöcke, die keine Attribute enthalten."
            myResult &= ControlChars.NewLine
            myResult &= ControlChars.NewLine & "Diese Funktion sammelt die Prüfergebnisse in einem Protokollbuffer (im Memory), um diese auszugeben, muss die Funktion '" & CBoxToolsCAD.CBoxConstants.CBoxGroupName_DWGSTRUCTURE(LanguageCodeAsInt) & " ==> Bericht erstellen/ausgeben (aus Protokollbuffer)' nachfolgend ausgeführt werden."
        Else
            myResult = "This function evaluates blocks which do not have attributes."
            myResult &= ControlChars.NewLine
            myResult &= ControlChars.NewLine & "This function stores the analyzation results in a protocoll buffer (in memory), to export them into a word-file you have to run function '" & CBoxToolsCAD.CBoxConstants.CBoxGroupName_DWGSTRUCTURE(LanguageCodeAsInt) & " ==> Report build/save (from protocoll buffer)' after this module here so you get the DOCX-file created."
        End If
        Return myResult
    End Function

    Public Overrides ReadOnly Property DateFunctionIntroduction As String
        Get
            Return "2021-05-18"
        End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2022-08-30"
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
        ' Always returns True; no setup is needed from the assembly path.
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
        ' Without activation nothing is read from the drawing; a message is added and False is
        ' returned.
        If (IsActivated(myThisAssembly)) Then
            'Start Transaction
            Dim TrAct As Transaction = Nothing
            Dim acLock As DocumentLock = Nothing
            Try
                'get myDBTransaction
                acLock = AcadDoc.LockDocument()
                TrAct = AcadDoc.Database.TransactionManager.StartTransaction()

                Dim myDataSet As New DataSet
                ' Semicolons are turned into commas so both separators work, e.g. "A*;DOOR"
                ' becomes "A*,DOOR". Blank input falls back to "*", which means all blocks.
                Dim myBlockNames As String = pBlockNames.Replace(";", ",")
                If (String.IsNullOrWhiteSpace(myBlockNames)) Then
                    myBlockNames = "*"
                End If

                ' The comma-separated name pattern is passed on as the block-name filter for
                ' collecting entities.
                Dim myListOfEnts As List(Of myCheckItem) = getEntsToList(AcadDoc, TrAct, myBlockNames)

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

                ' AddElement runs whether or not findings exist; the second argument is True
                ' only when a result table was added.
                WriteDoc.AddElement(Me, myDataSet.Tables.Count > 0, ReportResultType, myDataSet, ReportHeader, ReportDesc, ReportMaxDetailLines,
                        Nothing, Nothing, Nothing, ReportScreenshotSizePercent)

                ' Nothing was opened for write, so committing leaves the drawing unchanged.
                ' Clearing the reference keeps Finally from disposing it again.
                TrAct.Commit()
                TrAct.Dispose()
                TrAct = Nothing

                myResult = True
            Catch ex As Exception
                If (LanguageCodeShort.ToUpper.StartsWith("DE")) Then
                    TORTERIOMessaging.MessageAdd2("Fehler bei Berichterstellung.", ex)
                Else
                    TORTERIOMessaging.MessageAdd2("Error creating report.", ex)
                End If
                myResult = False
            Finally
                If (TrAct IsNot Nothing) Then
                    TrAct.Dispose()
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
        Dim myResult As Boolean = False

        Try
            ' simply check specific properties of the DBObjects and return TRUE to add to list
            Dim myObjectType As String = DBEnt.GetType.Name
            ' The exact type name is compared, so subclasses of BlockReference such as
            ' MInsertBlock and Table do not match. Only plain inserts are checked.
            Select Case myObjectType
                Case GetType(BlockReference).Name
                    ' check block internals only
                    Dim myBlockRef As BlockReference = DBEnt
                    Dim myBlockTableRecord As BlockTableRecord = TrAct.GetObject(myBlockRef.BlockTableRecord, OpenMode.ForRead)
                    ' References to proxy, external-reference, overlay or layout records are
                    ' left out, so only inserts of the drawing's own block definitions can be
                    ' reported.
                    If (Not myBlockTableRecord.IsAProxy AndAlso Not myBlockTableRecord.IsFromExternalReference AndAlso Not myBlockTableRecord.IsFromOverlayReference) AndAlso Not myBlockTableRecord.IsLayout Then
                        ' Only the reference's own attribute collection is tested. An insert
                        ' whose definition holds attribute definitions, but whose reference
                        ' carries no attributes, is still reported.
                        If (myBlockRef.AttributeCollection Is Nothing OrElse myBlockRef.AttributeCollection.Count = 0) Then
                            'No attributes found on the block reference
                            myResult = True
                        End If
                    End If
                ' Any other object type is never reported.
                Case Else

            End Select
        Catch ex As Exception
            ' An exception is logged, and the object then counts as not matching; it does not
            ' reach the caller.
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
    ''' Semicolons are accepted as well as the commas named here, because executeFunction
    ''' converts them.
    ''' </summary>
    <Browsable(True)>
    <DisplayName("Blocknames")>
    <CategoryAttribute("Function-Details")>
    <Description("List of Blocknames to check (Wildchar allowed, multiple different blocknames separated with comma ',')")>
    Public Property BlockNames As String
        Get
            Return pBlockNames
        End Get
        Set(value As String)
            ' Stored untrimmed and unchecked; executeFunction calls Replace on it, so Nothing
            ' must not be set.
            pBlockNames = value
        End Set
    End Property

    ''' <summary>
    ''' Fixed to INSERT so the filter always selects block references. Assigned values are
    ''' discarded, and the property is hidden from the grid.
    ''' </summary>
    <Browsable(False)>
    Public Overrides Property ObjectTypeFilter As String
        Get
            Return "INSERT"
        End Get
        Set(value As String)

        End Set
    End Property


#End Region 'Public Properties (Export as Function Parameters)

End Class
