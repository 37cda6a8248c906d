Imports System.IO
Imports System.ComponentModel
Imports Designer_0_02

''' <summary>
''' The Designer's jobs (D1-D10) in its real window under Xvfb: menus, dialogs, the tree's
''' context menu and the property grid.
''' </summary>
<Collection("designer")>
Public Class DesignerJobTests
    Inherits DesignerWindow

    ''' <summary>
    ''' Looks up the project's TOCItemsCollection under its Store with the base class's Find; the
    ''' context-menu test works on it.
    ''' </summary>
    Private Function Toc(ByVal prj As WebProject) As TOCItemsCollection
        Return Find(Of TOCItemsCollection)(prj.MyStore)
    End Function

    <Fact>
    Public Sub D01_StartOpensTheMainWindowWithTheRecentProjects()
        ' Seeds a recent list with b before a, so the first assertion checks that the menu keeps
        ' the file's order.
        Dim mru As String = Path.Combine(WebProject.PathToApplicationFolder, "mru.xml")
        File.WriteAllText(mru, "<mru><file name=""/p/b.mpcfg"" /><file name=""/p/a.mpcfg"" /></mru>")
        Try
            Dim frm As Form_Main = StartDesigner()
            Assert.Equal({"/p/b.mpcfg", "/p/a.mpcfg"}, frm.mnuRecent.MenuItems.Cast(Of MenuItem).Select(Function(m) m.Text).ToArray())
            Assert.True(frm.frmStore.Visible AndAlso frm.txtLog.Visible)
            ' With no project open, Save and Run must both start disabled; Or checks both in one
            ' assertion.
            Assert.False(frm.mnuSave.Enabled Or frm.mnuRun.Enabled)
            frm.Close()
        Finally
            ' Removes the seeded list even on failure, so other tests do not start with these two
            ' fake paths.
            File.Delete(mru)
        End Try
        ' Starts the built executable under mono as a separate process. xdotool then waits, at
        ' most 60 seconds through timeout, for a window titled Designer 0.02; a non-zero exit code
        ' means it never appeared.
        Dim p As Process = Process.Start(New ProcessStartInfo("mono", Path.Combine(WebProject.PathToApplicationFolder, "Designer002.exe")) With {.UseShellExecute = False})
        Try
            Dim search As Process = Process.Start(New ProcessStartInfo("timeout", "60 xdotool search --sync --name ""Designer 0.02""") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            search.WaitForExit()
            Assert.Equal(0, search.ExitCode)
        Finally
            ' Kill runs whether or not the window was found, so no Designer process outlives the
            ' test.
            p.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub D02_NewProjectCopiesTheTemplateRegistersTheVirtualDirectoryAndShowsTheStoreUnsaved()
        Dim prj As WebProject = NewProject(_frm, "d2")
        Assert.True(File.Exists(Path.Combine(prj.PathToProjectFolder, "bin/dalleRix.dll")))
        Assert.True(File.Exists(Path.Combine(prj.PathToProjectFolder, "mpSys/_uids.xml")))
        ' This compares raw text, so the attribute order, casing and spacing written by
        ' CommitChanges must match exactly.
        Assert.Contains(String.Format("<vdir name=""d2"" class=""IIsWebVirtualDir"" application=""true"" Path=""{0}"" EnableDefaultDoc=""True"" DefaultDoc=""default.aspx"" />", prj.PathToProjectFolder),
                        File.ReadAllText(Path.Combine(Root, "metabase.xml")))
        Assert.Same(prj.MyStore, _frm.frmStore.TreeView1.Nodes(0))
        Assert.Equal("Home", Find(Of Book)(prj.MyStore).Text)
        ' A fresh project counts as unsaved, so Save is enabled straight away.
        Assert.True(_frm.mnuSave.Enabled)

        ' Marks a template file so the second half can tell whether a repeated New over the same
        ' folder copied the template again.
        Dim css As String = Path.Combine(prj.PathToProjectFolder, "mpSys/site.css")
        File.WriteAllText(css, "edited")
        ' Answering No to the existing-folder question cancels: the open project, the edited file
        ' and a cancel line in the log all remain. Answering Yes replaces the project and
        ' overwrites the file.
        Assert.Contains("Directory already exists", MessageOf(Sub() NewProject(_frm, "d2"), "No"))
        Assert.Same(prj, _frm.Project)
        Assert.Equal("edited", File.ReadAllText(css))
        Assert.Contains("Project cancelled -- directory already exists", _frm.txtLog.Text)
        MessageOf(Sub() NewProject(_frm, "d2"), "Yes")
        Assert.NotSame(prj, _frm.Project)
        Assert.NotEqual("edited", File.ReadAllText(css))
    End Sub

    <Fact>
    Public Sub D03_OpenFromTheRecentListLogsAnUpgradeAndMovesTheFileToTheTop()
        Dim older As WebProject = NewProject(_frm, "d3a")
        Click(_frm.Menu, "File", "Save")
        Dim prj As WebProject = NewProject(_frm, "d3b")
        Click(_frm.Menu, "File", "Save")
        ' Removing helpText from the saved store file makes d3b load with an attribute missing.
        ' That missing attribute triggers the upgrade warning asserted below.
        File.WriteAllText(prj.PathToStoreFile, File.ReadAllText(prj.PathToStoreFile).Replace(" helpText=""Who we are.""", ""))
        ' A second main window reads the recent list that the two Saves wrote, so d3b, saved last,
        ' is first.
        Dim frm As Form_Main = StartDesigner()
        Assert.Equal(prj.PathToProjectFile, frm.mnuRecent.MenuItems(0).Text)
        ' The file name is queued before the click because the Open Project dialog is modal and
        ' the click blocks until it closes.
        TypeInto("Open Project", older.PathToProjectFolder & "/d3a.mpcfg")
        Click(frm.Menu, "File", "Open Project...")
        Assert.Equal("d3a", frm.Project.ProjectName)
        Assert.DoesNotContain("WARNING", frm.txtLog.Text)
        Click(frm.mnuRecent, prj.PathToProjectFile)
        Assert.Equal("d3b", frm.Project.ProjectName)
        Assert.Contains("WARNING: Not all attributes loaded -- upgrading to current version", frm.txtLog.Text)
        Assert.True(frm.mnuSave.Enabled)
        ' A freshly loaded recent list must start with the reopened d3b, followed by d3a.
        Assert.Equal({prj.PathToProjectFile, older.PathToProjectFile}, New MRUFileManager(WebProject.PathToApplicationFolder).Cast(Of String).Take(2).ToArray())
        frm.Close()
    End Sub

    <Fact>
    Public Sub D04_ContextMenuAddsCopiesPastesMovesAndDeletes()
        Dim prj As WebProject = NewProject(_frm, "d4")
        Click(_frm.Menu, "File", "Save")
        Dim toc As TOCItemsCollection = Me.Toc(prj)
        ' Pasting with nothing copied must leave the collection's four items unchanged.
        ContextClick(_frm, toc, "Paste")
        Assert.Equal(4, toc.Nodes.Count)
        ' Expects exactly one top-level Add entry. It also expects the first item's first submenu
        ' entry to be the TOCItem type name, which assumes Add is the menu's first item.
        Assert.Equal({"Designer_0_02.TOCItem"}, MenuTexts(_frm, toc).Where(Function(t) t = "Add").Select(Function(t) CType(_frm.frmStore.ContextMenu1.MenuItems(0), MenuItem).MenuItems(0).Text).ToArray())
        ContextClick(_frm, toc, "Add", "Designer_0_02.TOCItem")
        Dim item As TOCItem = CType(toc.LastNode, TOCItem)
        ContextClick(_frm, item, "Add", "Designer_0_02.Doc")
        Dim doc As Doc = Find(Of Doc)(item)
        ' The new Doc gets UID 5, and its TOCItem's CommandTarget follows as dc(5). A second Doc
        ' is refused with a message, so the item keeps one child and stays selected.
        Assert.Equal("5", doc.UID)
        Assert.Equal("dc(5)", item.CommandTarget)
        Assert.Contains("already has the maximum number of Designer_0_02.Doc", MessageOf(Sub() ContextClick(_frm, item, "Add", "Designer_0_02.Doc"), "OK"))
        Assert.Equal(1, item.Nodes.Count)
        Assert.Same(item, _frm.frmStore.TreeView1.SelectedNode)

        ContextClick(_frm, item, "Copy")
        ContextClick(_frm, toc, "Paste")
        Dim pasted As TOCItem = CType(toc.LastNode, TOCItem)
        Assert.NotSame(item, pasted)
        Assert.IsType(Of Doc)(pasted.Nodes(0))
        ' Paste makes a separate copy of the item and its Doc. The copied Doc gets its own UID, 7
        ' here, and the copy's CommandTarget is renumbered to match.
        Assert.Equal("7", CType(pasted.Nodes(0), Doc).UID)
        Assert.Equal("dc(7)", pasted.CommandTarget)

        ' Move Up from the last place makes it second to last, and Move Down puts it back.
        ContextClick(_frm, pasted, "Move Up")
        Assert.Same(pasted, toc.Nodes(toc.Nodes.Count - 2))
        ContextClick(_frm, pasted, "Move Down")
        Assert.Same(pasted, toc.LastNode)

        ' Cut and Paste moves the original node. Its text, command and target stay tied to its own
        ' Doc, and validating the moved item shows no message.
        ContextClick(_frm, Find(Of TOCItem)(toc, "About us"), "Cut")
        ContextClick(_frm, toc, "Paste")
        Dim moved As TOCItem = CType(toc.LastNode, TOCItem)
        Assert.Equal("About us", moved.Text)
        Assert.Equal("NAV", moved.CommandName)
        Assert.Equal("dc(" & CType(moved.Nodes(0), Doc).UID & ")", moved.CommandTarget)
        Assert.Null(MessageOf(Sub() moved.Validate(), "OK"))

        Dim welcome As TOCItem = Find(Of TOCItem)(toc, "Welcome")
        ' After Yes to the confirmation, deleting Welcome removes both the node and its generated
        ' page in the project folder.
        Dim vp As String = Path.Combine(prj.PathToProjectFolder, "welcome.aspx")
        Assert.True(File.Exists(vp))
        Assert.Contains("delete the selected node and all of its children", MessageOf(Sub() ContextClick(_frm, welcome, "Delete"), "Yes"))
        Assert.Null(Find(Of TOCItem)(toc, "Welcome"))
        Assert.False(File.Exists(vp))

        Dim books As BooksCollection = Find(Of BooksCollection)(prj.MyStore)
        ' Two answers are queued, Yes then OK: the required books collection is refused after the
        ' confirmation and stays under the Store.
        Assert.Contains("This item is required and cannot be deleted.", MessageOf(Sub() ContextClick(_frm, books, "Delete"), "Yes", "OK"))
        Assert.Same(prj.MyStore, books.Parent)
        ' Each edit in this test leaves the project unsaved.
        Assert.True(prj.IsDirty)
    End Sub

    <Fact>
    Public Sub D05_PropertyEditorsSetLocationImagesAndCollectionsAndMarkTheProjectUnsaved()
        Dim prj As WebProject = NewProject(_frm, "d5")
        Click(_frm.Menu, "File", "Save")
        Dim pnl As Panel = Find(Of Panel)(prj.MyStore)
        _frm.frmStore.TreeView1.SelectedNode = pnl
        Dim loc As Object = Nothing
        ' The location editor opens on the panel's current value, 0:0. Setting the maximum row and
        ' column and pressing OK makes EditValue return 9:4.
        Assert.Equal(1, Answer("Form_LocationEditor", Sub(f)
                                                      Dim dlg As Form_LocationEditor = CType(f, Form_LocationEditor)
                                                      Assert.Equal("0:0", dlg.LocationStr)
                                                      dlg.numRow.Value = 9
                                                      dlg.numColumn.Value = 4
                                                      dlg.btnOK.PerformClick()
                                                  End Sub, Sub() loc = New UITE_LocationEditor().EditValue(New EditContext(pnl), Nothing, pnl.Location)))
        Assert.Equal("9:4", loc)

        Dim item As TOCItem = Find(Of TOCItem)(prj.MyStore)
        TypeInto("Image File Selector", "mpSys/images/lamp.gif")
        ' The chosen image is stored relative to the project with a ./ prefix. It also adds a tree
        ' icon, so ImageIndex is the newest image, past the 17 built-in ones at 0 to 16.
        item.DefaultImage = CStr(New UITE_ProjectImageFile().EditValue(New EditContext(item), New EditContext(item), item.DefaultImage))
        Assert.Equal("./mpSys/images/lamp.gif", item.DefaultImage)
        Assert.Equal(_frm.frmStore.ImageList1.Images.Count - 1, item.ImageIndex)
        Assert.True(item.ImageIndex > 16)

        Dim st As Store = prj.MyStore
        Dim editor As New UITE_CollectionEditor(GetType(SharedLib.SearchSetupCollection))
        ' Closing the collection editor with OK, even with no change, marks the project unsaved.
        Assert.Equal(1, Answer("ConcreteCollectionForm", Sub(f) ClickButton(f, "OK"), Sub() editor.EditValue(New EditContext(st), New EditContext(st), st.SearchSetup)))
        Assert.True(prj.IsDirty)
        editor = New UITE_CollectionEditor(GetType(PanelOptionsCollection))
        Dim added As Object = Nothing
        Assert.Equal(1, Answer("ConcreteCollectionForm", Sub(f)
                                                            ClickButton(f, "Add")
                                                            ' The editor form's grid shows the entry just added;
                                                            ' it is captured so its fields can be set after the
                                                            ' dialog closes.
                                                            added = f.Controls.OfType(Of PropertyGrid).First().SelectedObject
                                                            ClickButton(f, "OK")
                                                        End Sub, Sub() editor.EditValue(New EditContext(pnl), New EditContext(pnl), pnl.Options)))
        Dim opt As PanelOption = Assert.IsType(Of PanelOption)(added)
        opt.Name = "note"
        opt.Value = "new"

        ' Saving writes the new option into the store file and disables Save again.
        Click(_frm.Menu, "File", "Save")
        Assert.Contains("<option name=""note"" value=""new"" />", File.ReadAllText(prj.PathToStoreFile))
        Assert.False(_frm.mnuSave.Enabled)
        _frm.frmStore.TreeView1.SelectedNode = pnl
        ' OnPropertyValueChanged is protected, so it is invoked by reflection to run Form_Store's
        ' handler as a real grid edit would. With the panel selected, that handler marks the
        ' project unsaved again.
        Dim raise As Reflection.MethodInfo = GetType(PropertyGrid).GetMethod("OnPropertyValueChanged", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        raise.Invoke(_frm.frmStore.PropertyGrid1, {New PropertyValueChangedEventArgs(Nothing, "0:0")})
        Assert.True(_frm.mnuSave.Enabled)
    End Sub

    <Fact>
    Public Sub D06_ValidateSelectsTheFirstFailingNodeAndShowsItsMessage()
        Dim prj As WebProject = NewProject(_frm, "d6")
        Dim doc As Doc = Find(Of Doc)(Find(Of TOCItem)(prj.MyStore, "About us"))
        ' An empty SourceFile makes this Doc fail: Validate shows the message and selects the Doc
        ' in the tree. With the path restored, no message appears and the log records the pass.
        doc.SourceFile = String.Empty
        Assert.Contains("SourceFile property not set", MessageOf(Sub() Click(_frm.Menu, "Project", "Validate"), "OK"))
        Assert.Same(doc, _frm.frmStore.TreeView1.SelectedNode)
        doc.SourceFile = "./content/about.html"
        Assert.Null(MessageOf(Sub() Click(_frm.Menu, "Project", "Validate"), "OK"))
        Assert.Contains("Validation passed", _frm.txtLog.Text)
    End Sub

    <Fact>
    Public Sub D07_SaveWritesTheStoreFilesAndPagesOnlyWhileUnsaved()
        Dim prj As WebProject = NewProject(_frm, "d7")
        Assert.True(_frm.mnuSave.Enabled)
        ' The hand-edited default page must survive Save, while the listed content pages are
        ' generated.
        File.WriteAllText(prj.PathToDefaultASPX, "<!-- edited by hand -->")
        Click(_frm.Menu, "File", "Save")
        For Each f As String In {"d7.mpcfg", "mpSys/_storeCfg.xml", "mpSys/_searchIdx.xml", "welcome.aspx", "products.aspx", "desk-lamp.aspx", "request-a-quote.aspx"}
            Assert.True(File.Exists(Path.Combine(prj.PathToProjectFolder, f)), f)
        Next
        Assert.False(File.Exists(Path.Combine(prj.PathToProjectFolder, "about-us.aspx")))
        Assert.Equal("<!-- edited by hand -->", File.ReadAllText(prj.PathToDefaultASPX))
        Assert.Contains("<target>bk(1):dc(2)</target>", File.ReadAllText(prj.PathToSearchIndexFile))
        Assert.False(_frm.mnuSave.Enabled)
        Assert.False(_frm.ProgressBar1.Visible)
        Assert.Contains("Project saved: " & prj.PathToProjectFile, _frm.txtLog.Text)
    End Sub

    <Fact>
    Public Sub D08_RunOpensTheSiteWhereTheServeCommandAnswers()
        Dim prj As WebProject = NewProject(_frm, "d8")
        Click(_frm.Menu, "File", "Save")
        Dim opened As String = Path.Combine(Root, "browser.txt")
        Dim browser As String = Path.Combine(Root, "browser.sh")
        ' A small script stands in as the browser and writes the URL it receives to a file.
        ' BROWSER points Run at it, and the loop waits at most ten seconds (50 × 200 ms) for that
        ' file.
        File.WriteAllText(browser, "#!/bin/sh" & vbLf & "echo ""$1"" > " & opened & vbLf)
        Process.Start("chmod", "+x " & browser).WaitForExit()
        Environment.SetEnvironmentVariable("BROWSER", browser)
        Click(_frm.Menu, "Project", "Run")
        For i As Integer = 1 To 50
            If File.Exists(opened) Then Exit For
            Threading.Thread.Sleep(200)
        Next
        Assert.Equal("http://localhost/d8", File.ReadAllText(opened).Trim())
        ' iis-serve.sh serves the registered directories of site 1 on localhost. The page is
        ' polled once a second for up to a minute, and connection errors count as not ready yet.
        SiteFixture.Run("stubs/iis-serve.sh", "start 1 localhost")
        Try
            Dim html As String = Nothing
            For i As Integer = 1 To 60
                Try
                    html = New Net.WebClient().DownloadString("http://localhost/d8/default.aspx")
                    If html.Contains(SiteClient.FRAME) Then Exit For
                Catch ex As Net.WebException
                End Try
                Threading.Thread.Sleep(1000)
            Next
            Assert.Contains("This site is built from the project template", html)
        Finally
            ' The server is stopped even when the assertion fails.
            SiteFixture.Run("stubs/iis-serve.sh", "stop")
        End Try
    End Sub

    <Fact>
    Public Sub D09_DocumentMenuOpensItsSourceInTheConfiguredEditor()
        Dim prj As WebProject = NewProject(_frm, "d9")
        Dim doc As Doc = Find(Of Doc)(Find(Of TOCItem)(prj.MyStore, "Products"))
        Assert.Contains("Edit Item Template", MenuTexts(_frm, doc))
        ' Expects xedit to start on the Doc's source file. pgrep -af lists full command lines and
        ' is polled for up to ten seconds; pkill closes the editor before the assertion, so a
        ' failure leaves no window open.
        ContextClick(_frm, doc, "Edit XML Source")
        Dim src As String = prj.PathToProjectFolder & "/content/products.xml"
        Assert.True(File.Exists(src))
        Dim found As Boolean
        For i As Integer = 1 To 50
            Dim pg As Process = Process.Start(New ProcessStartInfo("pgrep", "-af xedit") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            found = pg.StandardOutput.ReadToEnd().Contains(src)
            If found Then Exit For
            Threading.Thread.Sleep(200)
        Next
        Process.Start("pkill", "xedit").WaitForExit()
        Assert.True(found)
    End Sub

    <Fact>
    Public Sub D10_PanelLayoutEditorEditsTheLayoutItIsGiven()
        Dim prj As WebProject = NewProject(_frm, "d10")
        Dim layout As PanelLayout = Find(Of PanelLayout)(prj.MyStore)
        Dim result As Object = Nothing
        ' The editor opens the dialog on the same PanelLayout it is given and returns that object,
        ' so the BorderWidth set in the grid shows on the original. Both contexts are Nothing
        ' here.
        Assert.Equal(1, Answer("Form_PanelLayout", Sub(f)
                                                   Dim dlg As Form_PanelLayout = CType(f, Form_PanelLayout)
                                                   Assert.Same(layout, dlg.PropertyGrid1.SelectedObject)
                                                   dlg.MyPanelLayout.BorderWidth = 7
                                                   dlg.btnOK.PerformClick()
                                               End Sub, Sub() result = New UITE_PanelLayout().EditValue(Nothing, Nothing, layout)))
        Assert.Same(layout, result)
        Assert.Equal(7, layout.BorderWidth)
    End Sub

End Class

''' <summary>What a property grid hands an editor: the edited object and the dialog service.</summary>
Friend Class EditContext
    Implements ITypeDescriptorContext, Windows.Forms.Design.IWindowsFormsEditorService

    ''' <summary>
    ''' The object being edited, handed back as Instance.
    ''' </summary>
    Private ReadOnly _instance As Object

    Public Sub New(ByVal instance As Object)
        _instance = instance
    End Sub

    Public ReadOnly Property Instance As Object Implements ITypeDescriptorContext.Instance
        Get
            Return _instance
        End Get
    End Property

    Public Function GetService(ByVal serviceType As Type) As Object Implements IServiceProvider.GetService
        ' Only the editor service is offered, and it is this object itself; any other service type
        ' gets Nothing.
        Return If(serviceType Is GetType(Windows.Forms.Design.IWindowsFormsEditorService), Me, Nothing)
    End Function

    Public Function ShowDialog(ByVal dialog As Form) As DialogResult Implements Windows.Forms.Design.IWindowsFormsEditorService.ShowDialog
        ' Opens the dialog modally with no owner, so the calling editor blocks until the dialog
        ' closes.
        Return dialog.ShowDialog()
    End Function

    ''' <summary>
    ''' Container and PropertyDescriptor are always Nothing, the change notification does nothing,
    ''' and OnComponentChanging always allows the change.
    ''' </summary>
    Public ReadOnly Property Container As IContainer Implements ITypeDescriptorContext.Container
    Public ReadOnly Property PropertyDescriptor As PropertyDescriptor Implements ITypeDescriptorContext.PropertyDescriptor
    Public Sub OnComponentChanged() Implements ITypeDescriptorContext.OnComponentChanged
    End Sub
    Public Function OnComponentChanging() As Boolean Implements ITypeDescriptorContext.OnComponentChanging
        Return True
    End Function
    ''' <summary>
    ''' Drop-down requests return at once without showing anything.
    ''' </summary>
    Public Sub CloseDropDown() Implements Windows.Forms.Design.IWindowsFormsEditorService.CloseDropDown
    End Sub
    Public Sub DropDownControl(ByVal control As Control) Implements Windows.Forms.Design.IWindowsFormsEditorService.DropDownControl
    End Sub
End Class
