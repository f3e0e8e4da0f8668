Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices

''' <summary>
''' Base of every check function ("CBox" module). The host creates a check, fills its public
''' properties, calls initAssembly and then executeFunction on the open drawing. A check tells the
''' host its name, description and group in the current language (LanguageCodeShort).
''' </summary>
<Serializable()>
Public MustInherit Class CBoxBase

#Region "Language"

    ''' <summary>
    ''' Two-letter language code of the user interface ("DE", "EN", ...). Any code beginning with
    ''' "DE" gives German texts, every other code English. Set by the host; defaults to the current
    ''' UI culture.
    ''' </summary>
    Public Shared Property LanguageCodeShort As String = Globalization.CultureInfo.CurrentUICulture.TwoLetterISOLanguageName.ToUpper

    ''' <summary>Language as an LCID: 1031 (German) when LanguageCodeShort begins with "DE", else 1033 (English).</summary>
    Public Shared ReadOnly Property LanguageCodeAsInt As Integer
        Get
            If LanguageCodeShort IsNot Nothing AndAlso LanguageCodeShort.ToUpper.StartsWith("DE") Then Return 1031
            Return 1033
        End Get
    End Property

#End Region

#Region "Module description for the host"

    ' These describe the check to the host; they are no settings, so the property grid hides them.

    ''' <summary>Name of the check in the user's language.</summary>
    <System.ComponentModel.Browsable(False)>
    Public MustOverride ReadOnly Property AcScriptItemName As String

    ''' <summary>"GroupName: " and a short text, in the user's language.</summary>
    <System.ComponentModel.Browsable(False)>
    Public MustOverride ReadOnly Property AcScriptItemDescription As String

    ''' <summary>Group of the check in the host's tree.</summary>
    <System.ComponentModel.Browsable(False)>
    Public MustOverride ReadOnly Property AcScriptItemGroupName As String

    ''' <summary>False makes the host skip loading the check.</summary>
    <System.ComponentModel.Browsable(False)>
    Public Overridable ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>Name shown in the host's tree; defaults to AcScriptItemName.</summary>
    <System.ComponentModel.Browsable(False)>
    Public Overridable ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            Return AcScriptItemName
        End Get
    End Property

    ''' <summary>Long help text; defaults to none.</summary>
    Public Overridable Function AcScriptItemDescriptionsLong() As String
        Return ""
    End Function

    ''' <summary>Date the check was introduced ("yyyy-MM-dd"); "" when not given.</summary>
    <System.ComponentModel.Browsable(False)>
    Public Overridable ReadOnly Property DateFunctionIntroduction As String
        Get
            Return ""
        End Get
    End Property

    ''' <summary>Date of the check's last update ("yyyy-MM-dd"); "" when not given.</summary>
    <System.ComponentModel.Browsable(False)>
    Public Overridable ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return ""
        End Get
    End Property

    ''' <summary>Licence application name of the check.</summary>
    <System.ComponentModel.Browsable(False)>
    Public Overridable ReadOnly Property TORTERIORegAppName As String
        Get
            Return "CBox_Basic"
        End Get
    End Property

    ''' <summary>Licence application ID of the check.</summary>
    <System.ComponentModel.Browsable(False)>
    Public Overridable ReadOnly Property TORTERIORegAppID As String
        Get
            Return "5900"
        End Get
    End Property

    ''' <summary>";"-separated wildcard patterns of the licensee companies the check is limited to; "" = no limit.</summary>
    <System.ComponentModel.Browsable(False)>
    Public Overridable ReadOnly Property ModuleLimitedToCompanies As String
        Get
            Return ""
        End Get
    End Property

    ''' <summary>True marks a check that is superseded by another one.</summary>
    <System.ComponentModel.Browsable(False)>
    Public Overridable ReadOnly Property isOutdated As Boolean
        Get
            Return False
        End Get
    End Property

#End Region

#Region "Run"

    ''' <summary>Called after loading, before executeFunction, with the module's folder. False means failed.</summary>
    Public Overridable Function initAssembly(Path As String) As Boolean
        Return True
    End Function

    ''' <summary>Runs the check on the drawing; returns success.</summary>
    Public MustOverride Function executeFunction(AcadDoc As Document) As Boolean

#End Region

#Region "Licence"

    ''' <summary>Activations granted so far, keyed by "RegAppName|RegAppID".</summary>
    Private Shared ReadOnly pActivations As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Private Shared Function ActivationKey(RegAppName As String, RegAppID As String) As String
        Return RegAppName & "|" & RegAppID
    End Function

    ''' <summary>
    ''' True when this check's licence (TORTERIORegAppName, TORTERIORegAppID) is activated. Without a
    ''' kept activation the licence server is asked (with the assembly name and
    ''' ModuleLimitedToCompanies); a granted answer is kept.
    ''' </summary>
    Public Function IsActivated(asm As System.Reflection.Assembly) As Boolean
        Dim Key As String = ActivationKey(TORTERIORegAppName, TORTERIORegAppID)
        SyncLock pActivations
            If pActivations.Contains(Key) Then Return True
        End SyncLock
        Dim AsmName As String = If(asm Is Nothing, "", asm.GetName.Name)
        If TORTERIO.LicenceServer.LicenceServerClient.RequestActivation(TORTERIORegAppName, TORTERIORegAppID, AsmName, ModuleLimitedToCompanies) Then
            RecordActivation(TORTERIORegAppName, TORTERIORegAppID)
            Return True
        End If
        Return False
    End Function

    ''' <summary>Keeps an activation granted for (RegAppName, RegAppID).</summary>
    Friend Shared Sub RecordActivation(RegAppName As String, RegAppID As String)
        SyncLock pActivations
            pActivations.Add(ActivationKey(RegAppName, RegAppID))
        End SyncLock
    End Sub

#End Region

#Region "Report helpers"

    ''' <summary>Empties the report buffer.</summary>
    Public Shared Sub ClearReportElements()
        WriteDoc.Elements.Clear()
    End Sub

    ''' <summary>Screenshot of the entity on screen; see CheckBase.TakeScreenshot.</summary>
    Public Shared Function TakeScreenshot(AcadDoc As Document, ent As Entity, Optional ImgSize As System.Drawing.Size = Nothing, Optional selectElement As Boolean = False) As System.Drawing.Bitmap
        Return CheckBase.TakeScreenshot(AcadDoc, ent, ImgSize, selectElement)
    End Function

    ''' <summary>Link to a named view on the object; see CheckBase.createHyperLink.</summary>
    Public Shared Function createHyperLink(ByRef TrAct As Transaction, ByRef ObjID As ObjectId) As String
        Return CheckBase.createHyperLink(TrAct, ObjID)
    End Function

#End Region

End Class
