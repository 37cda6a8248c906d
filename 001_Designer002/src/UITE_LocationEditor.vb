' Property-grid editor that edits a location string in a modal Form_LocationEditor dialog. It
' returns the edited text only when the dialog ends with OK.
Option Strict On

Imports System.ComponentModel
Imports System.Drawing.Design

Public Class UITE_LocationEditor
  Inherits UITypeEditor

  Public Overrides Function EditValue(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal provider As System.IServiceProvider, ByVal value As Object) As Object
    Dim str As String

    str = CType(value, String)

    Dim locDlg As New Form_LocationEditor
    Dim dlgResult As DialogResult

    locDlg.LocationStr = str
    dlgResult = locDlg.ShowDialog

    ' Any other result, such as Cancel, returns the original value unchanged.
    If dlgResult = DialogResult.OK Then
      value = locDlg.LocationStr
    End If

    ' A new dialog is created on each call, so it is disposed here each time.
    locDlg.Dispose()

    Return value

  End Function

  Public Overrides Function GetEditStyle(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.Drawing.Design.UITypeEditorEditStyle
    Return UITypeEditorEditStyle.Modal
  End Function

  Public Overrides Function GetPaintValueSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
    Return False
  End Function

End Class
