Namespace Global.TORTERIO.TORTERIOTools

    ''' <summary>
    ''' The user-facing message list. The checks add their hints, errors and "not activated"
    ''' notes here; the host (and the start) shows them after a run.
    ''' </summary>
    Public NotInheritable Class TORTERIOMessaging

        ''' <summary>
        ''' Kind of a message. The checks spell the same kind several ways; the aliases share
        ''' one value: Undefined = MsgDefault = Auto, Err = MsgError, MT_ErrorCritical = fatal.
        ''' </summary>
        Public Enum MsgTypes
            Undefined = 0
            MsgDefault = Undefined
            Auto = Undefined
            All = 1
            Warning = 2
            Err = 3
            MsgError = Err
            MT_ErrorCritical = 4
            fatal = MT_ErrorCritical
            Exception = 5
        End Enum

        Private Shared ReadOnly pMessages As New List(Of String)

        ''' <summary>The messages added so far, oldest first.</summary>
        Public Shared ReadOnly Property Messages As List(Of String)
            Get
                Return pMessages
            End Get
        End Property

        ''' <summary>
        ''' Adds "[kind] message", followed by ": " and the exception's message when ex is given.
        ''' Undefined with an exception counts as Exception. ShowImmediately and Extra are not
        ''' used: every caller passes False and Nothing.
        ''' </summary>
        Public Shared Sub MessageAdd2(Message As String, Optional ex As System.Exception = Nothing, Optional MsgType As MsgTypes = MsgTypes.Undefined,
                                      Optional ShowImmediately As Boolean = False, Optional Extra As Object = Nothing)
            If MsgType = MsgTypes.Undefined AndAlso ex IsNot Nothing Then MsgType = MsgTypes.Exception
            Dim Kind As String
            Select Case MsgType
                Case MsgTypes.Warning : Kind = "Warn"
                Case MsgTypes.Err : Kind = "Err"
                Case MsgTypes.MT_ErrorCritical : Kind = "Fatal"
                Case MsgTypes.Exception : Kind = "Exception"
                Case Else : Kind = "Info"
            End Select
            Dim Text As String = "[" & Kind & "] " & Message
            If ex IsNot Nothing Then Text &= ": " & ex.Message
            SyncLock pMessages
                pMessages.Add(Text)
            End SyncLock
        End Sub

    End Class

    ''' <summary>String helpers.</summary>
    Public NotInheritable Class TORTERIOString

        ''' <summary>
        ''' Returns the 0-based field Index of Value split at Separator, or "" when there is no
        ''' such field. Example: ("0 . ""*LINE*""", 0, " ") gives "0".
        ''' </summary>
        Public Shared Function TORTERIO_StringPart(Value As String, Index As Integer, Separator As String) As String
            If Value Is Nothing OrElse Index < 0 Then Return ""
            Dim Parts() As String = Split(Value, Separator)
            If Index > Parts.GetUpperBound(0) Then Return ""
            Return Parts(Index)
        End Function

    End Class

End Namespace
