Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms
Imports System.Windows.Forms.Design

Namespace Global.TORTERIO

    Partial Public Module CBoxToolsCAD

        ''' <summary>Editors and converters for the checks' properties in the host's property grid.</summary>
        Public Class CBoxTypeConverters

            ''' <summary>
            ''' Modal editor for long free-text values (filters): a window with a multi-line text box.
            ''' The text is converted back to the property's type through the property's converter,
            ''' so it also serves Double properties.
            ''' </summary>
            Public Class FTextEditor
                Inherits UITypeEditor

                Public Overrides Function GetEditStyle(context As ITypeDescriptorContext) As UITypeEditorEditStyle
                    Return UITypeEditorEditStyle.Modal
                End Function

                Public Overrides Function EditValue(context As ITypeDescriptorContext, provider As IServiceProvider, value As Object) As Object
                    Dim Title As String = If(context?.PropertyDescriptor?.DisplayName, "")

                    Using frm As New Form, tb As New TextBox, pnl As New FlowLayoutPanel, btnOK As New Button, btnCancel As New Button
                        frm.Text = Title
                        frm.Size = New System.Drawing.Size(500, 350)
                        frm.StartPosition = FormStartPosition.CenterParent
                        frm.MinimizeBox = False
                        frm.MaximizeBox = False
                        frm.ShowInTaskbar = False
                        tb.Multiline = True
                        tb.AcceptsReturn = True
                        tb.WordWrap = False
                        tb.ScrollBars = ScrollBars.Both
                        tb.Dock = DockStyle.Fill
                        tb.Text = ToEditText(context, value)
                        btnOK.Text = "OK"
                        btnOK.DialogResult = DialogResult.OK
                        btnCancel.Text = If(CBox.CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE"), "Abbrechen", "Cancel")
                        btnCancel.DialogResult = DialogResult.Cancel
                        pnl.FlowDirection = FlowDirection.RightToLeft
                        pnl.AutoSize = True
                        pnl.Dock = DockStyle.Bottom
                        pnl.Controls.Add(btnCancel)
                        pnl.Controls.Add(btnOK)
                        frm.Controls.Add(tb)
                        frm.Controls.Add(pnl)
                        frm.CancelButton = btnCancel

                        Dim EdSvc As IWindowsFormsEditorService = Nothing
                        If provider IsNot Nothing Then EdSvc = TryCast(provider.GetService(GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)
                        Dim Result As DialogResult = If(EdSvc IsNot Nothing, EdSvc.ShowDialog(frm), frm.ShowDialog())
                        If Result <> DialogResult.OK Then Return value
                        Return FromEditText(context, tb.Text)
                    End Using
                End Function

                ''' <summary>The property's converter (the String converter without a property).</summary>
                Private Shared Function ConverterOf(context As ITypeDescriptorContext) As TypeConverter
                    Return If(context?.PropertyDescriptor?.Converter, TypeDescriptor.GetConverter(GetType(String)))
                End Function

                ''' <summary>Text shown in the edit box for the property's value.</summary>
                Friend Overridable Function ToEditText(context As ITypeDescriptorContext, value As Object) As String
                    Return If(value Is Nothing, "", ConverterOf(context).ConvertToString(context, value))
                End Function

                ''' <summary>The edit box's text as a value of the property's type (e.g. Double).</summary>
                Friend Overridable Function FromEditText(context As ITypeDescriptorContext, Text As String) As Object
                    Return ConverterOf(context).ConvertFromString(context, Text)
                End Function

            End Class

            ''' <summary>Like FTextEditor, for ";"-separated lists: one entry per line while editing.</summary>
            Public Class FTextEditor_Separator1
                Inherits FTextEditor

                Friend Overrides Function ToEditText(context As ITypeDescriptorContext, value As Object) As String
                    Return String.Join(vbCrLf, MyBase.ToEditText(context, value).Split(";"c).Select(Function(s) s.Trim))
                End Function

                Friend Overrides Function FromEditText(context As ITypeDescriptorContext, Text As String) As Object
                    Dim Lines = Text.Split({vbCrLf, vbLf, vbCr}, StringSplitOptions.None).Select(Function(s) s.Trim).Where(Function(s) s <> "")
                    Return MyBase.FromEditText(context, String.Join(";", Lines))
                End Function

            End Class

            ''' <summary>
            ''' Modal file dialog editor: the dialog starts at the current value and hands back the chosen
            ''' file, or the old value when cancelled. The editors below give the dialog and its file type.
            ''' </summary>
            Public MustInherit Class FileSelectTypeEditor
                Inherits UITypeEditor

                Protected MustOverride Function CreateDialog() As FileDialog

                Public Overrides Function GetEditStyle(context As ITypeDescriptorContext) As UITypeEditorEditStyle
                    Return UITypeEditorEditStyle.Modal
                End Function

                Public Overrides Function EditValue(context As ITypeDescriptorContext, provider As IServiceProvider, value As Object) As Object
                    Using dlg As FileDialog = CreateDialog()
                        Dim Current As String = If(value Is Nothing, "", value.ToString)
                        If Current <> "" AndAlso Current.IndexOfAny(IO.Path.GetInvalidPathChars) < 0 Then dlg.FileName = Current
                        If dlg.ShowDialog() = DialogResult.OK Then Return dlg.FileName
                        Return value
                    End Using
                End Function

            End Class

            ''' <summary>Opens a drawing file (*.dwg).</summary>
            Public Class FileSelectTypeEditor_DWG_OPEN
                Inherits FileSelectTypeEditor

                Protected Overrides Function CreateDialog() As FileDialog
                    Return New OpenFileDialog With {.Filter = "DWG (*.dwg)|*.dwg|*.*|*.*"}
                End Function

            End Class

            ''' <summary>Opens a Word document (*.docx), e.g. a report template.</summary>
            Public Class FileSelectTypeEditor_DOCX_OPEN
                Inherits FileSelectTypeEditor

                Protected Overrides Function CreateDialog() As FileDialog
                    Return New OpenFileDialog With {.Filter = "Word (*.docx)|*.docx|*.*|*.*"}
                End Function

            End Class

            ''' <summary>Names a Word document (*.docx) to be written, e.g. the report.</summary>
            Public Class FileSelectTypeEditor_DOCX_CREATE
                Inherits FileSelectTypeEditor

                Protected Overrides Function CreateDialog() As FileDialog
                    Return New SaveFileDialog With {.Filter = "Word (*.docx)|*.docx", .DefaultExt = "docx"}
                End Function

            End Class

            ''' <summary>
            ''' Drop-down of the definition lists a check can read: the symbol tables and the named
            ''' dictionaries, by the codes the checks test.
            ''' </summary>
            Public Class AcSymbolTableConverter
                Inherits StringConverter

                Private Shared ReadOnly pValues() As String = {"BLOCKS", "DIMENSIONSTYLES", "LAYER", "LINETYPES", "REG-APPS", "TEXTSTYLES", "UCS", "VIEWS",
                                                              "GROUPS", "LAYOUTS", "MATERIALS", "MLEADERSTYLES", "MLSTYLES"}

                Public Overrides Function GetStandardValuesSupported(context As ITypeDescriptorContext) As Boolean
                    Return True
                End Function

                Public Overrides Function GetStandardValuesExclusive(context As ITypeDescriptorContext) As Boolean
                    Return True
                End Function

                Public Overrides Function GetStandardValues(context As ITypeDescriptorContext) As StandardValuesCollection
                    Return New StandardValuesCollection(pValues)
                End Function

            End Class

        End Class

    End Module

End Namespace
