' Stand-in for the CAD program's managed API (not the real one): documents, the editor with
' its selection, and the renderer. A drawing comes in from an ASCII DXF file; the command line
' is standard output, and the screen and renderer give blank pictures of the asked size.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput

Namespace Autodesk.AutoCAD.ApplicationServices

    ''' <summary>An open drawing.</summary>
    Public Class Document
        Public ReadOnly Property Database As Database
        Public ReadOnly Property Editor As Editor
        ''' <summary>Full path of the drawing file.</summary>
        Public ReadOnly Property Name As String

        Friend Sub New(db As Database, name As String)
            Database = db : Me.Name = name
            Editor = New Editor(Me)
        End Sub

        Public Function LockDocument() As DocumentLock
            Return New DocumentLock
        End Function
    End Class

    ''' <summary>A document lock; the stand-in has no other users, so it locks nothing.</summary>
    Public Class DocumentLock
        Implements IDisposable

        Friend Sub New()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>The open documents (stand-in extra: Open reads a DXF file).</summary>
    Public Class DocumentCollection
        Public Property MdiActiveDocument As Document

        Friend Sub New()
        End Sub

        ''' <summary>Reads an ASCII DXF file into a new document and makes it the active one.</summary>
        Public Function Open(fileName As String) As Document
            Dim path = IO.Path.GetFullPath(fileName)
            Dim db As New Database(False, True)
            db.ReadDwgFile(path, FileOpenMode.OpenForReadAndAllShare, True, "")
            MdiActiveDocument = New Document(db, path)
            Return MdiActiveDocument
        End Function
    End Class

End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices.Core

    ''' <summary>The CAD program itself.</summary>
    Public NotInheritable Class Application
        Private Sub New()
        End Sub

        Public Shared ReadOnly Property DocumentManager As New DocumentCollection
        Public Shared ReadOnly Property MainWindow As New Windows.Window
    End Class

End Namespace

Namespace Autodesk.AutoCAD.EditorInput

    Public Enum PromptStatus
        [Error] = -5001
        OK = 5100
    End Enum

    ''' <summary>The command line and selection of a document.</summary>
    Public Class Editor
        Friend CurrentView As ViewTableRecord

        Public ReadOnly Property Document As ApplicationServices.Document

        Friend Sub New(doc As ApplicationServices.Document)
            Document = doc
        End Sub

        ''' <summary>Writes to the command line (standard output).</summary>
        Public Sub WriteMessage(message As String)
            Console.Out.Write(message)
        End Sub

        Public Sub SetCurrentView(value As ViewTableRecord)
            CurrentView = value
        End Sub

        ''' <summary>Selects every entity of model space and the paper-space layouts that passes the filter (ssget "X").</summary>
        Public Function SelectAll(filter As SelectionFilter) As PromptSelectionResult
            Dim ids = SelectionFilterEval.Run(Document.Database, If(filter Is Nothing, New TypedValue() {}, filter.Values))
            If ids.Count = 0 Then Return New PromptSelectionResult(PromptStatus.Error, Nothing)
            Return New PromptSelectionResult(PromptStatus.OK, New SelectionSet(ids.ToArray))
        End Function
    End Class

    Public Class SelectionFilter
        Friend ReadOnly Values As TypedValue()

        Public Sub New(value As TypedValue())
            Values = If(value, New TypedValue() {})
        End Sub
    End Class

    Public Class PromptSelectionResult
        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property Value As SelectionSet

        Friend Sub New(status As PromptStatus, value As SelectionSet)
            Me.Status = status : Me.Value = value
        End Sub
    End Class

    Public Class SelectionSet
        Private ReadOnly ids As ObjectId()

        Friend Sub New(ids As ObjectId())
            Me.ids = ids
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return ids.Length
            End Get
        End Property

        Public Function GetObjectIds() As ObjectId()
            Return CType(ids.Clone, ObjectId())
        End Function
    End Class

End Namespace

Namespace Autodesk.AutoCAD.GraphicsSystem

    ''' <summary>Renderer stand-in: the CAD program's renderer is not rebuilt, so a snapshot is a blank picture in the background colour.</summary>
    Public Class View
        Implements IDisposable

        Public Property BackgroundColor As System.Drawing.Color = System.Drawing.Color.White

        Public Sub Add(ent As Entity)
        End Sub

        Public Sub ZoomExtents(minPt As Geometry.Point3d, maxPt As Geometry.Point3d)
        End Sub

        Public Function GetSnapshot(rect As System.Drawing.Rectangle) As System.Drawing.Bitmap
            Dim bmp As New System.Drawing.Bitmap(Math.Max(1, rect.Width), Math.Max(1, rect.Height))
            Using g = System.Drawing.Graphics.FromImage(bmp)
                g.Clear(BackgroundColor)
            End Using
            Return bmp
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
