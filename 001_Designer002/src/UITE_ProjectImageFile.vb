' Property-grid editor that picks an image file, with an all-files filter as a fallback. The
' choice is stored relative to the project folder.
Option Strict On

Public Class UITE_ProjectImageFile
  Inherits System.Windows.Forms.Design.FileNameEditor

  Private dlg1 As New OpenFileDialog

  Public Overrides Function EditValue(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal provider As System.IServiceProvider, ByVal value As Object) As Object
    Dim str As String
    Dim prjStore As Store = CType(context.Instance, BaseElement).MyStore
    str = CType(value, String)

    dlg1.RestoreDirectory = False
    dlg1.Title = "Image File Selector"
    dlg1.Filter = "Image File (*.gif;*.jpg;*.tif;*.bmp;*.ico)|*.gif;*.jpg;*.tif;*.bmp;*.ico|(All files)|*.*"
    ' An empty value starts browsing in the project folder. Otherwise browsing starts in the
    ' directory of the current path, after that path is converted to absolute.
    If str = String.Empty Then
      dlg1.InitialDirectory = prjStore.MyProject.PathToProjectFolder
    Else
      dlg1.InitialDirectory = System.IO.Path.GetDirectoryName(prjStore.MyProject.ConvertPath2Absolute(str))
    End If
    dlg1.FileName = dlg1.InitialDirectory & "\*.*"
    ' Cancelling the dialog returns the value unchanged.
    If dlg1.ShowDialog = DialogResult.OK Then
      value = prjStore.MyProject.ConvertPath2Relative(dlg1.FileName)
    End If

    Return value
  End Function

End Class
