''' <summary>
''' The Designer's main window: the File and Project menus, the store form (tree and property
''' grid), the log and the progress bar that WebProject's Save drives.
''' </summary>
Public Class Form_Main
  Inherits System.Windows.Forms.Form

  Friend ProgressBar1 As New ProgressBar
  Friend frmStore As New Form_Store
  Friend txtLog As New TextBox
  Friend mnuRecent As New MenuItem("&Recent Projects")
  Friend mnuSave, mnuValidate, mnuRun As MenuItem

  ''' <summary>
  ''' Stays Nothing until a project is created or opened. The Save, Validate and Run handlers use it
  ''' without a Nothing check, so EnableDisable must keep those menus disabled until then.
  ''' </summary>
  Private _project As WebProject
  ''' <summary>
  ''' Built on the application folder, the same folder where the tests place mru.xml.
  ''' UpdateRecentMenu lists paths in the order this object enumerates them.
  ''' </summary>
  Private _mru As New MRUFileManager(WebProject.PathToApplicationFolder)

  Public Sub New()
    MyBase.New()
    Text = "Designer 0.02"
    ClientSize = New Size(900, 640)

    Dim mnuFile As New MenuItem("&File")
    mnuFile.MenuItems.Add("&New Project...", AddressOf mnuNew_Click)
    mnuFile.MenuItems.Add("&Open Project...", AddressOf mnuOpen_Click)
    mnuFile.MenuItems.Add(mnuRecent)
    mnuSave = mnuFile.MenuItems.Add("&Save", AddressOf mnuSave_Click)
    mnuFile.MenuItems.Add("E&xit", AddressOf mnuExit_Click)
    Dim mnuProject As New MenuItem("&Project")
    mnuValidate = mnuProject.MenuItems.Add("&Validate", AddressOf mnuValidate_Click)
    mnuRun = mnuProject.MenuItems.Add("&Run", AddressOf mnuRun_Click)
    Menu = New MainMenu(New MenuItem() {mnuFile, mnuProject})

    txtLog.Multiline = True
    txtLog.ReadOnly = True
    txtLog.ScrollBars = ScrollBars.Vertical
    txtLog.Dock = DockStyle.Bottom
    txtLog.Height = 120
    ProgressBar1.Dock = DockStyle.Bottom
    ProgressBar1.Visible = False
    frmStore.TopLevel = False
    frmStore.FormBorderStyle = FormBorderStyle.None
    frmStore.Dock = DockStyle.Fill
    Controls.Add(frmStore)
    Controls.Add(txtLog)
    Controls.Add(ProgressBar1)
    frmStore.Show()

    ' Runs last, once every MenuItem field is assigned, because EnableDisable reads mnuSave,
    ' mnuValidate and mnuRun.
    UpdateRecentMenu()
    EnableDisable()
  End Sub

  Friend ReadOnly Property Project() As WebProject
    Get
      Return _project
    End Get
  End Property

  ''' <summary>
  ''' Each entry starts with the 24-hour time and ends in CRLF, so the read-only box shows one
  ''' message per line.
  ''' </summary>
  Friend Sub UpdateLog(ByVal text As String)
    txtLog.AppendText(DateTime.Now.ToString("HH:mm:ss") & "  " & text & vbCrLf)
  End Sub

  ''' <summary>
  ''' Save only while there are unsaved changes; Validate and Run while a project is open.
  ''' </summary>
  Friend Sub EnableDisable()
    mnuSave.Enabled = _project IsNot Nothing AndAlso _project.IsDirty
    mnuValidate.Enabled = _project IsNot Nothing
    mnuRun.Enabled = _project IsNot Nothing
  End Sub

  Friend Sub NewProject(ByVal name As String, ByVal folder As String, ByVal server As String, ByVal siteNo As String, ByVal defaultPage As String)
    Dim prj As New WebProject(name, folder, server, siteNo, defaultPage, Me)
    ' A project the user cancelled has no store; the open one stays.
    If prj.MyStore Is Nothing Then Exit Sub
    _project = prj
    ShowProject()
  End Sub

  Friend Sub OpenProject(ByVal pth As String)
    ' Unlike NewProject, this replaces the current project without any check. The file is added to
    ' the recent list before the tree is shown.
    _project = New WebProject(pth, Me)
    AddRecent(_project.PathToProjectFile)
    ShowProject()
  End Sub

  Private Sub ShowProject()
    ' ShowStore adds the Store node itself to the tree. The tree and property grid therefore edit
    ' the live project objects, not copies.
    frmStore.ShowStore(_project.MyStore)
    Text = "Designer 0.02 - " & _project.ProjectName
    UpdateLog("Project " & _project.ProjectName & " in " & _project.PathToProjectFolder)
    EnableDisable()
  End Sub

  Private Sub AddRecent(ByVal pth As String)
    ' The list is written to disk on every add, so the next start of the Designer sees it even if
    ' this session never saves the project.
    _mru.AddFile(pth)
    _mru.Save()
    UpdateRecentMenu()
  End Sub

  Private Sub UpdateRecentMenu()
    ' Clearing first keeps a path from appearing twice when the menu is rebuilt after an add.
    mnuRecent.MenuItems.Clear()
    For Each pth As String In _mru
      ' The caption is the full path, and mnuRecentFile_Click passes that text straight back to
      ' OpenProject.
      mnuRecent.MenuItems.Add(pth, AddressOf mnuRecentFile_Click)
    Next
    ' An empty list leaves Recent Projects greyed out instead of opening an empty submenu.
    mnuRecent.Enabled = mnuRecent.MenuItems.Count > 0
  End Sub

  Private Sub mnuNew_Click(ByVal sender As Object, ByVal e As EventArgs)
    Dim dlg As New Form_NewProject
    ' Only OK creates a project. The text boxes are read before Dispose, in the order NewProject
    ' takes its parameters.
    If dlg.ShowDialog(Me) = DialogResult.OK Then
      NewProject(dlg.txtName.Text, dlg.txtFolder.Text, dlg.txtServer.Text, dlg.txtSiteNo.Text, dlg.txtDefaultPage.Text)
    End If
    dlg.Dispose()
  End Sub

  Private Sub mnuOpen_Click(ByVal sender As Object, ByVal e As EventArgs)
    Dim dlg As New OpenFileDialog
    dlg.Title = "Open Project"
    dlg.Filter = "Project files (*." & SharedLib.PROJECT_FILE_EXT & ")|*." & SharedLib.PROJECT_FILE_EXT
    If dlg.ShowDialog(Me) = DialogResult.OK Then OpenProject(dlg.FileName)
    dlg.Dispose()
  End Sub

  Private Sub mnuRecentFile_Click(ByVal sender As Object, ByVal e As EventArgs)
    OpenProject(CType(sender, MenuItem).Text)
  End Sub

  Private Sub mnuSave_Click(ByVal sender As Object, ByVal e As EventArgs)
    ' Save returns False when validation fails, and then the file is not added to the recent list.
    ' EnableDisable refreshes Save from IsDirty in both cases.
    If _project.Save() Then
      UpdateLog("Project saved: " & _project.PathToProjectFile)
      AddRecent(_project.PathToProjectFile)
    Else
      UpdateLog("Project not saved: it did not pass validation")
    End If
    EnableDisable()
  End Sub

  Private Sub mnuValidate_Click(ByVal sender As Object, ByVal e As EventArgs)
    ' A failed validation adds nothing to the log; only a pass is logged.
    If _project.Validate() Then UpdateLog("Validation passed")
  End Sub

  Private Sub mnuRun_Click(ByVal sender As Object, ByVal e As EventArgs)
    _project.Run()
    UpdateLog(String.Format("Started http://{0}/{1}", _project.ServerName, _project.ProjectName))
  End Sub

  Private Sub mnuExit_Click(ByVal sender As Object, ByVal e As EventArgs)
    Close()
  End Sub

End Class
