Imports System.IO
Imports System.Reflection
Imports System.Xml
Imports System.Xml.Serialization
Imports Autodesk.AutoCAD.ApplicationServices
Imports TORTERIO.CBox
Imports TORTERIO.TORTERIOTools

''' <summary>
''' The start: does the check host's part and no more. Without arguments it lists every check of
''' the module; with a drawing (DXF) and a check list (XML, the checks as XmlSerializer writes them)
''' it opens the drawing, runs the checks in list order and prints the message list.
''' </summary>
Module CBoxStart

    Function Main(args As String()) As Integer
        Dim cboxModule As Assembly = GetType(CBoxBase).Assembly
        Dim checkTypes As List(Of Type) = cboxModule.GetTypes().Where(Function(t) t.IsPublic AndAlso Not t.IsAbstract AndAlso GetType(CBoxBase).IsAssignableFrom(t)).OrderBy(Function(t) t.Name).ToList()

        If args.Length < 2 Then
            For Each checkType As Type In checkTypes
                Dim check As CBoxBase = CType(Activator.CreateInstance(checkType), CBoxBase)
                Console.WriteLine(checkType.Name)
                Console.WriteLine("    " & check.AcScriptItemGroupName & " | " & check.AcScriptItemName_DISPLAY)
                Console.WriteLine("    " & check.AcScriptItemDescription.Replace(vbCr, "").Replace(vbLf, " "))
            Next
            Return 0
        End If

        Dim doc As Document = Core.Application.DocumentManager.Open(Path.GetFullPath(args(0)))
        Dim moduleFolder As String = Path.GetDirectoryName(cboxModule.Location)
        Dim checkList As New XmlDocument
        checkList.Load(args(1))
        For Each node As XmlNode In checkList.DocumentElement.ChildNodes
            If node.NodeType <> XmlNodeType.Element Then Continue For
            Dim checkType As Type = checkTypes.FirstOrDefault(Function(t) t.Name = node.LocalName)
            If checkType Is Nothing Then
                Console.WriteLine("Unknown check: " & node.LocalName)
                Continue For
            End If
            Dim check As CBoxBase = CType(New XmlSerializer(checkType).Deserialize(New XmlNodeReader(node)), CBoxBase)
            check.initAssembly(moduleFolder)
            Dim done As Boolean = check.executeFunction(doc)
            Console.WriteLine(checkType.Name & ": " & done.ToString)
        Next

        For Each message As String In TORTERIOMessaging.Messages
            Console.WriteLine(message)
        Next
        Return 0
    End Function

End Module
