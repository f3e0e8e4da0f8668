''' <summary>
''' Result types of a report element. The checks spell the unset value several ways; they all
''' stand for the same default.
''' </summary>
Public Class CheckResult

    Public Enum ReportResultType
        NONE = 0
        Undefined = 0
        Unknown = 0
        NA = 0
        GroupHeader = 1
        allMessages = 2
        MarkInsert = 3
        ResultListType_Information = 4
    End Enum

End Class
