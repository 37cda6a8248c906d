''' <summary>
''' Asks for what a new WebProject needs: name, folder, web server name, web site number and
''' default page.
''' </summary>
Public Class Form_NewProject
  Inherits System.Windows.Forms.Form

  Friend txtName As New TextBox
  Friend txtFolder As New TextBox
  Friend txtServer As New TextBox
  Friend txtSiteNo As New TextBox
  Friend txtDefaultPage As New TextBox
  Friend btnOK As New Button
  Friend btnCancel As New Button
  ''' <summary>
  ''' The default parent for new projects is a folder named mpProjects under the user's Personal
  ''' folder.
  ''' </summary>
  Private Shared ReadOnly PROJECTS_FOLDER As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "mpProjects")

  Public Sub New()
    MyBase.New()
    Text = "New Project"
    FormBorderStyle = FormBorderStyle.FixedDialog
    ClientSize = New Size(460, 200)
    ' Defaults are the local server, site number 1 and default.aspx. The folder starts at
    ' PROJECTS_FOLDER and then follows the name as it is typed.
    txtServer.Text = "localhost"
    txtSiteNo.Text = "1"
    txtDefaultPage.Text = "default.aspx"
    txtFolder.Text = PROJECTS_FOLDER
    ' Captions and boxes are paired by index, so both arrays must keep the same order and length.
    ' Each row sits 30 pixels below the last, with the label 3 pixels lower than its box.
    Dim captions() As String = {"Project name:", "Project folder:", "Web server name:", "Web site no:", "Default page:"}
    Dim boxes() As TextBox = {txtName, txtFolder, txtServer, txtSiteNo, txtDefaultPage}
    For i As Integer = 0 To boxes.Length - 1
      Dim lbl As New Label
      lbl.Text = captions(i)
      lbl.Location = New Point(10, 13 + i * 30)
      lbl.AutoSize = True
      boxes(i).Location = New Point(130, 10 + i * 30)
      boxes(i).Width = 315
      Controls.AddRange(New Control() {lbl, boxes(i)})
    Next
    AddHandler txtName.TextChanged, AddressOf txtName_TextChanged
    btnOK.Text = "OK"
    btnOK.DialogResult = DialogResult.OK
    btnOK.Location = New Point(290, 165)
    btnCancel.Text = "Cancel"
    btnCancel.DialogResult = DialogResult.Cancel
    btnCancel.Location = New Point(370, 165)
    Controls.AddRange(New Control() {btnOK, btnCancel})
    AcceptButton = btnOK
    CancelButton = btnCancel
  End Sub

  Private Sub txtName_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
    ' Each edit overwrites the folder with PROJECTS_FOLDER plus the name, so "d2" gives
    ' mpProjects/d2 and any folder typed earlier is lost.
    txtFolder.Text = IO.Path.Combine(PROJECTS_FOLDER, txtName.Text)
  End Sub

End Class
