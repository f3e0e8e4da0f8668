Namespace Global.TORTERIO

    ''' <summary>
    ''' Shared CBox helpers. A module, so that its members and nested types are reachable from
    ''' TORTERIO.CBox without qualification, as CBoxToolsCAD.X and as TORTERIO.CBoxToolsCAD.X.
    ''' </summary>
    Partial Public Module CBoxToolsCAD

        ''' <summary>
        ''' True when Value matches an entry of List: first by equality, then as a VB Like pattern
        ''' ("*", "?", "#", "[...]"). Both ignore case unless CaseSensitive is True. An empty or
        ''' missing list gives False.
        ''' </summary>
        Public Function isStringPartOfList(Value As String, List() As String, Optional CaseSensitive As Boolean = False) As Boolean
            If List Is Nothing Then Return False
            Dim tValue As String = If(Value, "")
            If Not CaseSensitive Then tValue = tValue.ToUpper
            For Each Entry As String In List
                If Entry Is Nothing Then Continue For
                Dim tEntry As String = If(CaseSensitive, Entry, Entry.ToUpper)
                If tValue = tEntry Then Return True
                If tValue Like tEntry Then Return True
            Next
            Return False
        End Function

        ''' <summary>Same as CBoxConstants.CBoxGroupName_DWGSTRUCTURE, for callers that use it unqualified.</summary>
        Public Function CBoxGroupName_DWGSTRUCTURE(LanguageCode As Integer) As String
            Return CBoxConstants.CBoxGroupName_DWGSTRUCTURE(LanguageCode)
        End Function

        Public Class CBoxConstants

            ''' <summary>Name of the "DWG structure" group: German for 1031, English otherwise.</summary>
            Public Shared Function CBoxGroupName_DWGSTRUCTURE(LanguageCode As Integer) As String
                If LanguageCode = 1031 Then Return "DWG-Struktur"
                Return "DWG structure"
            End Function

            Public Class Filter
            End Class

        End Class

    End Module

End Namespace
