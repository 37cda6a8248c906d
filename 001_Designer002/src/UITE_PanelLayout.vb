' Property-grid editor that opens a modal Form_PanelLayout dialog on the PanelLayout value.
Option Strict On

Imports System.ComponentModel
Imports System.Drawing.Design

Public Class UITE_PanelLayout
  Inherits UITypeEditor

  Public Overrides Function GetEditStyle(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.Drawing.Design.UITypeEditorEditStyle
    Return UITypeEditorEditStyle.Modal
  End Function

  Public Overrides Function EditValue(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal provider As System.IServiceProvider, ByVal value As Object) As Object

    Dim pnlDlg As New Form_PanelLayout

    ' The same PanelLayout object is passed to the dialog and returned whatever the dialog result,
    ' so changes appear only if the dialog alters that object in place.
    pnlDlg.MyPanelLayout = CType(value, PanelLayout)
    pnlDlg.ShowDialog()
    pnlDlg.Dispose()

    Return value

  End Function

  Public Overrides Function GetPaintValueSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
    Return True
  End Function

End Class
