Imports System.IO
Imports System.Reflection
Imports Designer_0_02

''' <summary>
''' Works the Designer as a user does: menus, context menus and modal dialogs (message boxes
''' included), each answered while it is open.
''' </summary>
Friend Module Ui

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "designer-tests-" & Process.GetCurrentProcess().Id)

    ''' <summary>A shown main window, with the IIS stand-in's records kept under Root.</summary>
    Public Function StartDesigner() As Form_Main
        Environment.SetEnvironmentVariable("IIS_METABASE", Path.Combine(Root, "metabase.xml"))
        Dim frm As New Form_Main
        frm.Show()
        Application.DoEvents()
        Return frm
    End Function

    ''' <summary>A new project from the template, as New Project makes it (the dialog answered).</summary>
    Public Function NewProject(ByVal frm As Form_Main, ByVal name As String) As WebProject
        Dim folder As String = Path.Combine(Root, name)
        Assert.Equal(1, Answer("Form_NewProject", Sub(f)
                                                  Dim dlg As Form_NewProject = CType(f, Form_NewProject)
                                                  dlg.txtName.Text = name
                                                  dlg.txtFolder.Text = folder
                                                  dlg.btnOK.PerformClick()
                                              End Sub, Sub() Click(frm.Menu, "File", "New Project...")))
        Return frm.Project
    End Function

    ''' <summary>Clicks the menu item with this text (without its accelerator mark).</summary>
    Public Sub Click(ByVal menu As Menu, ByVal ParamArray path() As String)
        For Each mi As MenuItem In menu.MenuItems
            If mi.Text.Replace("&", "") = path(0) Then
                If path.Length = 1 Then mi.PerformClick() Else Click(mi, path.Skip(1).ToArray())
                Return
            End If
        Next
        Throw New Exception("No menu item " & path(0))
    End Sub

    ''' <summary>Right-clicks a tree node: its context menu is built, and the item clicked.</summary>
    Public Sub ContextClick(ByVal frm As Form_Main, ByVal node As BaseElement, ByVal ParamArray path() As String)
        Dim cm As ContextMenu = frm.frmStore.ContextMenu1
        frm.frmStore.TreeView1.SelectedNode = node
        node.UpdateContextMenu(cm)
        Click(cm, path)
    End Sub

    Public Function MenuTexts(ByVal frm As Form_Main, ByVal node As BaseElement) As String()
        Dim cm As ContextMenu = frm.frmStore.ContextMenu1
        node.UpdateContextMenu(cm)
        Return cm.MenuItems.Cast(Of MenuItem).Select(Function(m) m.Text).ToArray()
    End Function

    ''' <summary>
    ''' Runs the action; each window of this type that opens meanwhile is handed to the next
    ''' answer, in turn. Returns how many opened.
    ''' </summary>
    Public Function Answer(ByVal typeName As String, ByVal respond As Action(Of Form), ByVal action As Action, Optional ByVal count As Integer = 1) As Integer
        Dim seen As New List(Of Form)
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms
                                   If f.GetType.Name = typeName AndAlso f.Visible AndAlso Not seen.Contains(f) Then
                                       seen.Add(f)
                                       If seen.Count = count Then t.Stop()
                                       respond(f)
                                       Return
                                   End If
                               Next
                           End Sub
        t.Start()
        Try
            action()
        Finally
            t.Dispose()
        End Try
        Return seen.Count
    End Function

    ''' <summary>
    ''' Runs the action, clicks a button of each message box it shows, one button a box, and
    ''' returns the messages.
    ''' </summary>
    Public Function MessageOf(ByVal action As Action, ByVal ParamArray buttons() As String) As String
        Dim msg As String = Nothing
        Dim n As Integer = 0
        Answer("MessageBoxForm", Sub(f)
                                     msg &= String.Join("|", f.GetType.GetFields(BindingFlags.NonPublic Or BindingFlags.Instance).
                                         Where(Function(fi) fi.FieldType Is GetType(String)).Select(Function(fi) CStr(fi.GetValue(f))))
                                     ClickButton(f, buttons(n))
                                     n += 1
                                 End Sub, action, buttons.Length)
        Return msg
    End Function

    ''' <summary>
    ''' Types a file name and Enter into the file dialog with this title once it opens: Mono's file
    ''' dialogs are driven from the keyboard with xdotool, as a user types. The search is repeated,
    ''' since one that meets a window closing meanwhile fails.
    ''' </summary>
    Public Sub TypeInto(ByVal title As String, ByVal text As String)
        Process.Start(New ProcessStartInfo("sh", String.Format("-c ""for i in $(seq 150); do w=$(xdotool search --name '{0}' 2>/dev/null | head -n 1); [ -n \""$w\"" ] && break; sleep 0.2; done; sleep 1; " &
                                           "xdotool windowfocus --sync $w type --delay 20 '{1}'; xdotool key Return""", title, text)) With {.UseShellExecute = False})
    End Sub

    Public Sub ClickButton(ByVal parent As Control, ByVal text As String)
        For Each c As Control In parent.Controls
            If TypeOf c Is Button AndAlso c.Text.Replace("&", "") = text Then
                CType(c, Button).PerformClick()
                Return
            End If
            ClickButton(c, text)
        Next
    End Sub

    Public Function Find(Of T As BaseElement)(ByVal node As TreeNode, Optional ByVal text As String = Nothing) As T
        For Each n As TreeNode In node.Nodes
            If TypeOf n Is T AndAlso (text Is Nothing OrElse n.Text = text) Then Return CType(n, T)
            Dim found As T = Find(Of T)(n, text)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

End Module

''' <summary>A test with its own shown main window, closed after it.</summary>
Public MustInherit Class DesignerWindow
    Implements IDisposable

    Protected ReadOnly _frm As Form_Main = StartDesigner()

    Public Sub Dispose() Implements IDisposable.Dispose
        _frm.Close()
        _frm.Dispose()
    End Sub
End Class
