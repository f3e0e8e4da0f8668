Imports System.Drawing

''' <summary>
''' The report buffer ("Protokollbuffer"): the checks add their result elements here, one after
''' another, and the report function writes them all into a DOCX (see CreateReport).
''' </summary>
Partial Public Class WriteDoc

    ''' <summary>
    ''' One buffered element. The check's name and description are taken when it is added, so later
    ''' changes of the check's settings do not alter the queued element.
    ''' </summary>
    Friend Class ReportElement
        Public ItemName As String
        Public ItemDescription As String
        Public HasResults As Boolean
        Public ResultType As CheckResult.ReportResultType
        Public Data As DataSet
        Public Header As String
        Public Description As String
        Public MaxDetailLines As Integer
        Public Screenshot As Bitmap
        Public ScreenshotText As String
        Public Hyperlink As String
        Public ScreenshotSizePercent As Integer
    End Class

    Friend Shared ReadOnly Elements As New List(Of ReportElement)

    ''' <summary>
    ''' Adds a result element. HasResults True means the check found something, which counts as an
    ''' error for ContainsErrors. An empty Header or Description falls back to the check's name or
    ''' description. MaxDetailLines &lt;= 0 means all rows.
    ''' </summary>
    Public Shared Sub AddElement(CBoxItem As CBoxBase, HasResults As Boolean, ResultType As CheckResult.ReportResultType, Data As DataSet,
                                 Header As String, Description As String,
                                 Optional MaxDetailLines As Integer = 0, Optional Screenshot As Bitmap = Nothing,
                                 Optional ScreenshotText As String = Nothing, Optional Hyperlink As String = Nothing,
                                 Optional ScreenshotSizePercent As Integer = 100)
        Dim el As New ReportElement
        el.ItemName = CBoxItem.AcScriptItemName_DISPLAY
        el.ItemDescription = CBoxItem.AcScriptItemDescription
        el.HasResults = HasResults
        el.ResultType = ResultType
        el.Data = If(Data, New DataSet)
        el.Header = If(String.IsNullOrWhiteSpace(Header), el.ItemName, Header)
        el.Description = If(String.IsNullOrWhiteSpace(Description), el.ItemDescription, Description)
        el.MaxDetailLines = MaxDetailLines
        el.Screenshot = Screenshot
        el.ScreenshotText = ScreenshotText
        el.Hyperlink = Hyperlink
        el.ScreenshotSizePercent = ScreenshotSizePercent
        Elements.Add(el)
    End Sub

    ''' <summary>True when any buffered element found something.</summary>
    Public Shared ReadOnly Property ContainsErrors As Boolean
        Get
            Return Elements.Any(Function(el) el.HasResults)
        End Get
    End Property

    Public Shared Property Overrides_ScreenshotCreationDisable As Boolean = False
    Public Shared Property Overrides_ScreenshotBackgroundColor_DoOverwrite As Boolean = False
    Public Shared Property Overrides_ScreenshotBackGroundColor As Color = Color.White
    Public Shared Property Overrides_ResetOverridesAfterReport As Boolean = False

    ''' <summary>Puts the report-wide overrides back to their defaults.</summary>
    Public Shared Sub resetOverrides()
        Overrides_ScreenshotCreationDisable = False
        Overrides_ScreenshotBackgroundColor_DoOverwrite = False
        Overrides_ScreenshotBackGroundColor = Color.White
        Overrides_ResetOverridesAfterReport = False
    End Sub

End Class
