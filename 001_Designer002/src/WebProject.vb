' Represents one web project on disk and runs its lifecycle: creating it from a template folder,
' opening it from a project file, saving, generating pages and opening it in a browser. The first
' constructor copies the template tree, registers an IIS virtual directory and loads the
' template's store; the second reads the server settings from the project file and loads the
' project's own store. Save writes the project file and, only when the store validates, the store
' file, then derives the search index and one ASPX page per document from that same XML. The
' project-specific file paths are built from the project folder.
Imports Microsoft.VisualBasic
Imports System.ComponentModel

Public Class WebProject

  ''' <summary>
  ''' Name of the template folder under the application folder; PathToProjectTemplateFolder appends
  ''' it.
  ''' </summary>
  Public Const PROJECT_TEMPLATE_FOLDER As String = "projectTemplate_0_02"

  'Constants to be moved to a setup INI file
  Private Const ICON_WIDTH As Integer = 16
  Private Const ICON_HEIGHT As Integer = 16

  Private _projectName As String
  Private _pathToProjectFolder As String
  Private _serverName As String
  Private _webSiteNo As String
  Private _defaultASPXFile As String
  Private _parentForm As Form_Main
  Private _isDirty As Boolean
  Private _myStore As Store
  ''' <summary>
  ''' Maps an absolute image path to its index in the parent form's image list, so each file is
  ''' loaded and added only once.
  ''' </summary>
  Private _customIL As New Hashtable

  <Description("Project Name, also name for IIS virtual directory"), Browsable(True), Category("Properties")> _
  Public ReadOnly Property ProjectName() As String
    Get
      Return _projectName
    End Get
  End Property

  <Browsable(True), Category("Properties"), Description("Web Server Name")> Public Property ServerName() As String
    Get
      Return _serverName
    End Get
    Set(ByVal Value As String)
      _serverName = Value
    End Set
  End Property

  <Description("Web Site No (1,2,3 ...)"), Browsable(True), Category("Properties")> Public Property WebSiteNo() As String
    Get
      Return _webSiteNo
    End Get
    Set(ByVal Value As String)
      _webSiteNo = Value
    End Set
  End Property

  ''' <summary>
  ''' Example: an assembly in C:\App\bin gives C:\App. The "\bin" check is case-sensitive, so "\Bin"
  ''' is kept; trailing separators are trimmed so callers can append "\" themselves.
  ''' </summary>
  Public Shared ReadOnly Property PathToApplicationFolder() As String
    Get
      Dim pth As String
      pth = Reflection.Assembly.GetExecutingAssembly.Location
      pth = IO.Path.GetDirectoryName(pth)
      If pth.EndsWith("\bin") Then pth = pth.Substring(0, pth.Length - 4)
      pth = pth.TrimEnd(New Char() {"\"c})
      pth = pth.TrimEnd(New Char() {"/"c})
      Return pth
    End Get
  End Property

  Public Shared ReadOnly Property PathToProjectTemplateFolder() As String
    Get
      Return PathToApplicationFolder & "\" & PROJECT_TEMPLATE_FOLDER
    End Get
  End Property

  ReadOnly Property PathToProjectFolder() As String
    Get
      Return _pathToProjectFolder
    End Get
  End Property

  ''' <summary>
  ''' Example: folder C:\p and project name shop give C:\p\shop. followed by the shared project file
  ''' extension.
  ''' </summary>
  ReadOnly Property PathToProjectFile() As String
    Get
      Return _pathToProjectFolder & "\" & _projectName & "." & SharedLib.PROJECT_FILE_EXT
    End Get
  End Property

  ReadOnly Property PathToStoreFile() As String
    Get
      Return _pathToProjectFolder & "\" & SharedLib.STORE_CONFIG_FOLDER & "\" & SharedLib.STORE_FILE
    End Get
  End Property

  ReadOnly Property PathToDefaultASPX() As String
    Get
      Return _pathToProjectFolder & "\" & _defaultASPXFile
    End Get
  End Property

  ReadOnly Property PathToUIDsFile() As String
    Get
      Return _pathToProjectFolder & "\" & SharedLib.STORE_CONFIG_FOLDER & "\" & SharedLib.UIDS_FILE
    End Get
  End Property

  ReadOnly Property PathToSearchIndexFile() As String
    Get
      Return _pathToProjectFolder & "\" & SharedLib.STORE_CONFIG_FOLDER & "\" & SharedLib.SEARCH_IDX_FILE
    End Get
  End Property

  Friend ReadOnly Property MyStore() As Store
    Get
      Return _myStore
    End Get
  End Property

  ''' <summary>
  ''' Setting the property asks the parent form to refresh its enabled controls; the constructors
  ''' and Save write the field directly and skip that refresh.
  ''' </summary>
  Friend Property IsDirty() As Boolean
    Get
      Return _isDirty
    End Get
    Set(ByVal Value As Boolean)
      _isDirty = Value
      If _parentForm IsNot Nothing Then
        _parentForm.EnableDisable()
      End If
    End Set
  End Property

  Friend ReadOnly Property ParentForm() As Form_Main
    Get
      Return _parentForm
    End Get
  End Property

  ''' <summary>
  ''' Reads the counter kept for this element's tag name in the UIDs file, returns its current value
  ''' and stores the value plus one. Example: a counter of 7 returns "7" and leaves 8 in the file.
  ''' The file is loaded and saved on every call, and the cast throws if the object is not a
  ''' BaseElement.
  ''' </summary>
  Public Function GetUID(ByVal se As IObjectWithUID) As String
    Dim tname As String
    Dim cUID As Integer

    tname = CType(se, BaseElement).TagName
    Dim xdoc As New System.Xml.XmlDocument
    xdoc.Load(PathToUIDsFile)
    Dim xn As System.Xml.XmlNode = xdoc.DocumentElement.SelectSingleNode(String.Format("uid[@name='{0}']", tname))
    If xn Is Nothing Then
      Throw New Exception("Unknown field for UID generation: " & tname)
    End If
    ' CInt throws if the stored text is not an integer.
    cUID = CInt(xn.InnerText)
    xn.InnerText = (cUID + 1).ToString
    xdoc.Save(PathToUIDsFile)

    Return cUID.ToString
  End Function

  ''' <summary>
  ''' A rooted path must lie under the project folder and becomes "./" plus the remainder; a path
  ''' that is not rooted only gets its backslashes turned into slashes. Example: folder C:\p and
  ''' C:\P\img\a.gif give ./img/a.gif. A path outside the folder shows a message and returns an
  ''' empty string.
  ''' </summary>
  Public Function ConvertPath2Relative(ByVal pth As String) As String
    If IO.Path.IsPathRooted(pth) Then
      'convert to relative path
      Dim idx As Integer
      idx = pth.ToLower.IndexOf(PathToProjectFolder.ToLower & IO.Path.DirectorySeparatorChar)
      ' The match, the folder and its separator, is case-insensitive and must start at position 0.
      If idx <> 0 Then
        MsgBox("Project files have to be located under the project folder " & PathToProjectFolder)
        Return String.Empty
      End If
      ' Skips the folder's length plus one for its separator, keeping the remainder's original
      ' casing.
      pth = "./" & pth.Substring(PathToProjectFolder.Length + 1)
    End If
    pth = pth.Replace("\"c, "/"c)
    Return pth
  End Function

  Public Function ConvertPath2Absolute(ByVal pth As String) As String
    ' Reverses the relative form: ./img/a.gif becomes <folder>/img/a.gif, with this system's
    ' separator, so that other programs find the file too. An empty result returns empty instead
    ' of the bare folder.
    pth = pth.Replace("./", "")
    pth = pth.Replace("/"c, IO.Path.DirectorySeparatorChar)
    ' Every "./" is removed, not only a leading one, so "a/./b" also becomes "a\b" on Windows.
    If pth = String.Empty Then
      Return String.Empty
    End If
    Return PathToProjectFolder & IO.Path.DirectorySeparatorChar & pth
  End Function

  ''' <summary>
  ''' Fields are set first because PrepareProjectFolder and CreateVDir read the paths, server and
  ''' site number. If the user declines to overwrite an existing folder, the constructor returns
  ''' early and no store is loaded. Otherwise the store comes from the template's store file and the
  ''' project starts dirty so that it gets saved.
  ''' </summary>
  Public Sub New(ByVal wpName As String, ByVal pth2ProjectFolder As String, ByVal srvName As String, ByVal wsNo As String, ByVal defASPXFile As String, ByVal prntForm As Form_Main)
    _parentForm = prntForm
    _pathToProjectFolder = pth2ProjectFolder
    _projectName = wpName
    _serverName = srvName
    _webSiteNo = wsNo
    _defaultASPXFile = defASPXFile
    'Create Folder
    If Not PrepareProjectFolder() Then Exit Sub
    _myStore = CreateStoreObject(PathToProjectTemplateFolder & "\" & SharedLib.STORE_CONFIG_FOLDER & "\" & SharedLib.STORE_FILE)
    _isDirty = True
  End Sub

  ''' <summary>
  ''' The project name is the file name without its last extension: "shop.mpp" gives "shop", while a
  ''' name starting with a dot, such as ".mpp", is kept whole. Each of the three root attributes
  ''' must exist, or reading its Value throws.
  ''' </summary>
  Public Sub New(ByVal pth2ProjectFile As String, ByVal prntForm As Form_Main)
    _parentForm = prntForm
    _pathToProjectFolder = IO.Path.GetDirectoryName(pth2ProjectFile)
    _projectName = IO.Path.GetFileName(pth2ProjectFile)
    Dim idx As Integer = _projectName.LastIndexOf("."c)
    If idx > 0 Then
      _projectName = _projectName.Substring(0, idx)
    End If
    Dim xdoc As New Xml.XmlDocument
    xdoc.Load(pth2ProjectFile)
    _serverName = xdoc.DocumentElement.Attributes("serverName").Value
    _webSiteNo = xdoc.DocumentElement.Attributes("webSiteNo").Value
    _defaultASPXFile = xdoc.DocumentElement.Attributes("defaultASPXFile").Value
    _isDirty = False
    'Create public store object
    _myStore = CreateStoreObject(PathToStoreFile)
  End Sub

  Public Sub Run()
    Dim mgr As New IISVDirManager(_serverName, _webSiteNo)
    If mgr.Find(_projectName) Is Nothing Then
      mgr.Create(_projectName, _pathToProjectFolder, _defaultASPXFile)
    End If
    Dim url As String
    url = String.Format("http://{0}/{1}", _serverName, _projectName)

    ' Mono's shell execute does not reach the desktop's URL opener, so it is called by name.
    Process.Start("xdg-open", url)
  End Sub

  Public Function Validate() As Boolean
    Return _myStore.Validate
  End Function

  ''' <summary>
  ''' The root element is turned into a Store by the BaseElement factory, with this project passed
  ''' in; the cast throws if the root maps to another type. The tree is expanded before the store is
  ''' returned.
  ''' </summary>
  Private Function CreateStoreObject(ByVal pth2XMLFile As String) As Store
    Dim xdoc As New Xml.XmlDocument
    xdoc.Load(pth2XMLFile)
    Dim st As Store = CType(BaseElement.CreateFromXmlNode(xdoc.DocumentElement, Me), Store)
    st.ExpandAll()
    Return st
  End Function

  ''' <summary>
  ''' The project file is written even when validation fails. On an invalid store, nothing else is
  ''' written, the dirty flag stays as it was and the result is False. The store XML is saved first
  ''' and the same document is then passed on, so the search index and pages are built from exactly
  ''' what was saved.
  ''' </summary>
  Public Function Save() As Boolean
    Dim xdoc As New Xml.XmlDocument
    Dim s As String
    s = "<mpProject"
    s += SharedLib.UtilityFunctions.SaveAttribute("serverName", _serverName)
    s += SharedLib.UtilityFunctions.SaveAttribute("webSiteNo", _webSiteNo)
    s += SharedLib.UtilityFunctions.SaveAttribute("defaultASPXFile", _defaultASPXFile)
    s += " />"
    xdoc.LoadXml(s)
    xdoc.Save(PathToProjectFile)

    If Validate() Then
      xdoc = New Xml.XmlDocument
      xdoc.LoadXml(_myStore.Save)
      xdoc.Save(PathToStoreFile)
      CreateSearchIndex(xdoc)
      CreateVirtualPages(xdoc)
      _isDirty = False               'set to not dirty
      Return True
    Else
      Return False
    End If

  End Function

  ''' <summary>
  ''' For each search setup item, writes a searchItem element that lists one target, made from the
  ''' book uid and the doc uid, for each matching document, and saves the result as the search index
  ''' file. A matching doc with no book ancestor makes the uid lookup throw.
  ''' </summary>
  Private Sub CreateSearchIndex(ByVal xdoc As Xml.XmlDocument)
    Dim s As String

    s = "<searchIdx>" & vbCrLf
    For Each ssi As SharedLib.SearchSetupItem In _myStore.SearchSetup
      s &= String.Format("<searchItem uid=""{0}"">", ssi.UID) & vbCrLf
      Dim xnl As Xml.XmlNodeList
      ' Matches docs under visible tocItems whose search section references this setup item's uid.
      xnl = xdoc.SelectNodes(String.Format("//tocItem[@visible='true']/doc[search/searchItem[@uid='{0}']]", ssi.UID))
      For Each xn As Xml.XmlNode In xnl
        'create a search target
        Dim tgt As SharedLib.CommandTarget
        Dim suid As String = xn.Attributes("uid").Value
        Dim buid As String = xn.SelectSingleNode("ancestor::book/@uid").Value
        tgt = New SharedLib.CommandTarget(buid, suid, String.Empty)
        s &= String.Format("<target>{0}</target>", tgt.ToString) & vbCrLf
      Next
      s &= "</searchItem>" & vbCrLf
    Next
    s &= "</searchIdx>"

    Dim xdoci As New Xml.XmlDocument
    xdoci.LoadXml(s)
    xdoci.Save(PathToSearchIndexFile)
  End Sub

  ''' <summary>
  ''' Writes the default ASPX page if it is missing, and stops if that fails. It then clones one
  ''' page per doc marked vpSupport. An error stops the remaining pages and is shown and logged; the
  ''' progress bar is hidden on both paths.
  ''' </summary>
  Private Sub CreateVirtualPages(ByVal xdoc As Xml.XmlDocument)

    If Not IO.File.Exists(PathToDefaultASPX) Then
      Try
        CreateDefaultASPXFile(xdoc)
      Catch ex As Exception
          MsgBox("Error generating default ASPX file", MsgBoxStyle.Exclamation)
        Exit Sub
      End Try
    End If

    _parentForm.ProgressBar1.Visible = True

    Try
      Dim xnl As Xml.XmlNodeList
      xnl = xdoc.DocumentElement.SelectNodes("//doc[@vpSupport='true']")
      'add all items in ITEM_LIST_DOCUMENTs
      For i As Integer = 0 To xnl.Count - 1
        CloneDefaultASPX(xnl.Item(i), Nothing)
        ' Integer division: with 4 docs the bar shows 0, 24, 49 and 74. With no docs the loop body
        ' never runs, so there is no division by zero.
        _parentForm.ProgressBar1.Value = i * 99 \ xnl.Count
        ' Lets the form repaint the progress bar during a long loop.
        System.Windows.Forms.Application.DoEvents()
      Next
    Catch ex As Exception
      Dim sErr As String = "Error creating virtual pages -- " & ex.Message
      MsgBox(sErr, MsgBoxStyle.Exclamation)
      ParentForm.UpdateLog(sErr)
    End Try

    _parentForm.ProgressBar1.Visible = False

  End Sub

  ''' <summary>
  ''' Copies the default ASPX page line by line into a new file named from CreateVPAddress of the
  ''' page name (the name attribute, or else the uid), replacing its head section with a generated
  ''' one. For a top-level doc xne is Nothing; for an item of a list document, xn is the item and
  ''' xne its parent doc.
  ''' </summary>
  Private Sub CloneDefaultASPX(ByVal xn As Xml.XmlNode, ByVal xne As Xml.XmlNode)
    Dim pageName As String
    If xn.Attributes("name") Is Nothing Then
      pageName = xn.Attributes("uid").Value
    Else
      pageName = xn.Attributes("name").Value
    End If

    Dim vp As String
    vp = SharedLib.UtilityFunctions.CreateVPAddress(pageName)
    Dim sr As New IO.StreamReader(PathToDefaultASPX, System.Text.Encoding.GetEncoding("windows-1252"))
    Dim fs As New IO.FileStream(PathToProjectFolder & "\" & vp, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.Read)
    Dim sw As New IO.StreamWriter(fs, System.Text.Encoding.GetEncoding("windows-1252"))
    Dim s As String = sr.ReadLine
    ' The files are closed whatever happens, so an error does not leave them open.
    Try
      While Not s Is Nothing
        ' Spaces are removed and case is ignored, so "< head >" also matches. The inner loop then
        ' reads up to the line containing /HEAD, which may be this same line, and that whole line
        ' is replaced by the new header.
        If s.Replace(" ", "").ToUpper.IndexOf("<HEAD>") >= 0 Then
          'encountered HEAD section, replace with custom head
          'skip previous head section
          While Not s Is Nothing AndAlso s.ToUpper.IndexOf("/HEAD") < 0
            s = sr.ReadLine
          End While
          ' Exit Sub still runs the Finally block, so the streams are closed.
          If s Is Nothing Then
            MsgBox("Cannot clone, error in the heading structure of " & PathToDefaultASPX, MsgBoxStyle.Exclamation)
            Exit Sub
          Else
            If xne Is Nothing Then
              s = InsertCustomHeader(xn, xne)
            Else
              ' The arguments are swapped so that the parent doc's attributes build the header and
              ' the item's name becomes the title.
              s = InsertCustomHeader(xne, xn)
            End If
          End If
        End If
        sw.WriteLine(s)
        s = sr.ReadLine
      End While
    Finally
      sw.Close()
      fs.Close()
      sr.Close()
    End Try

    'clone all ITEM_LIST_DOCUMENT items
    If xne Is Nothing AndAlso xn.Attributes("type").Value = "ITEM_LIST_DOCUMENT" Then
      Dim xdoc As New Xml.XmlDocument
      ' The source file is stored as a project-relative path.
      Dim pth As String = ConvertPath2Absolute(xn.Attributes("sourceFile").Value)
      xdoc.Load(pth)
      Dim xnl As Xml.XmlNodeList = xdoc.DocumentElement.SelectNodes("child::*")
      For Each xne2 As Xml.XmlNode In xnl
        CloneDefaultASPX(xne2, xn)
      Next
    End If
  End Sub

  ''' <summary>
  ''' Builds the replacement head with the title, meta tags, the book's stylesheet and a server
  ''' script that stores a startup target in the session on page load. The description, keywords and
  ''' title attributes and the book ancestor's cssFile must exist, or reading them throws.
  ''' </summary>
  Private Function InsertCustomHeader(ByVal xn As Xml.XmlNode, ByVal xne As Xml.XmlNode) As String
    Dim s As String = "<HEAD>" & vbCrLf
    Dim desc As String = xn.Attributes("description").Value
    Dim keywords As String = xn.Attributes("keywords").Value
    Dim cssFile As String = xn.SelectSingleNode("ancestor::book").Attributes("cssFile").Value
    Dim title As String = xn.Attributes("title").Value
    Dim auth As String = MyStore.Author
    ' For a list item that has a name, the name replaces the doc's title.
    If Not xne Is Nothing AndAlso Not xne.Attributes("name") Is Nothing Then
      title = xne.Attributes("name").Value
    End If
    s &= String.Format("<TITLE>{0}</TITLE>", title) & vbCrLf
    s &= "<META HTTP-EQUIV=""content-type"" CONTENT=""text/html; charset=windows-1252"">" & vbCrLf
    s &= "<META NAME=""Robots"" CONTENT=""ALL"">" & vbCrLf
    s &= String.Format("<META NAME=""Author"" CONTENT=""{0}"">", auth) & vbCrLf
    s &= String.Format("<META NAME=""Description"" CONTENT=""{0}"">", desc) & vbCrLf
    s &= String.Format("<META NAME=""Keywords"" CONTENT=""{0}"">", keywords) & vbCrLf
    s &= String.Format("<LINK REL=""stylesheet"" type=""text/css"" href=""{0}"">", cssFile) & vbCrLf
    'Startup Script
    Dim tgt As SharedLib.CommandTarget

    ' The target holds the book uid and the doc uid, plus the item uid when a list item is given.
    If xne Is Nothing Then
      tgt = New SharedLib.CommandTarget(xn.SelectSingleNode("ancestor::book").Attributes("uid").Value, xn.Attributes("uid").Value, String.Empty)
    Else
      tgt = New SharedLib.CommandTarget(xn.SelectSingleNode("ancestor::book").Attributes("uid").Value, xn.Attributes("uid").Value, xne.Attributes("uid").Value)
    End If
    s &= "<SCRIPT runat=""server"">" & vbCrLf
    s &= "  Sub Page_Load(sender As Object, e As EventArgs) handles mybase.Load" & vbCrLf
    s &= String.Format("    Page.Session(""{0}"")=""{1}""", SharedLib.STARTUP_TARGET_KEY, tgt.ToString) & vbCrLf
    s &= "   End Sub" & vbCrLf
    s &= "</SCRIPT>" & vbCrLf
    'End Startup Script
    s &= "</HEAD>"
    Return s
  End Function

  ''' <summary>
  ''' Returns False only when the folder already exists and the user does not choose Yes; otherwise
  ''' it copies the template tree into the folder and registers the virtual directory.
  ''' </summary>
  Private Function PrepareProjectFolder() As Boolean
    If IO.Directory.Exists(PathToProjectFolder) Then
      If MsgBox("Directory already exists. Click Yes to overwrite, No to cancel", MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then
        ParentForm.UpdateLog("Project cancelled -- directory already exists")
        'User canceled creating project
        Return False
      End If
    End If
    SharedLib.UtilityFunctions.CreateAndCopyDirectory(WebProject.PathToProjectTemplateFolder, PathToProjectFolder)
    CreateVDir()
    Return True
  End Function

  ''' <summary>
  ''' Creates the virtual directory only if none with the project name exists; always returns True.
  ''' </summary>
  Private Function CreateVDir() As Boolean
    Dim mgr As New IISVDirManager(_serverName, _webSiteNo)
    If mgr.Find(_projectName) Is Nothing Then
      mgr.Create(_projectName, _pathToProjectFolder, _defaultASPXFile)
    End If
    Return True
  End Function

  ''' <summary>
  ''' The stylesheet comes from the first book; with no book, cssFile stays Nothing and
  ''' String.Format renders an empty href. The page's title is the store's name and its form hosts
  ''' the MasterFrame control.
  ''' </summary>
  Private Function CreateDefaultASPXFile(ByVal xdoc As Xml.XmlDocument) As Boolean

    Dim xn As Xml.XmlNode = xdoc.DocumentElement.SelectSingleNode("books/book")
    Dim cssFile As String
    If Not xn Is Nothing Then
      cssFile = xn.Attributes("cssFile").Value
    End If
    Dim s As String
    s = "<%@ Register TagPrefix=""dalleRix"" Namespace=""dalleRix"" Assembly=""dalleRix"" %>" & vbCrLf
    s &= "<%@ Page AutoEventWireup=""false"" %>" & vbCrLf
    s &= "<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.0 Transitional//EN"">" & vbCrLf
    s &= "<HTML>" & vbCrLf
    s &= "<HEAD>" & vbCrLf
    s &= "<TITLE>" & MyStore.Name & "</TITLE>" & vbCrLf
    s &= String.Format("<LINK REL=""stylesheet"" type=""text/css"" href=""{0}"">", cssFile) & vbCrLf
    s &= "</HEAD>" & vbCrLf
    s &= "<BODY>" & vbCrLf
    s &= "<FORM id=""Form1"" runat=""server"">" & vbCrLf
    s &= "<dalleRix:MasterFrame id=""monoPlane_WebControl1"" runat=""server"" />" & vbCrLf
    s &= "</FORM>"
    s &= "</BODY>" & vbCrLf
    s &= "</HTML>" & vbCrLf

    'lock this file
    Dim fs As New IO.FileStream(PathToDefaultASPX, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.Read)
    Dim sw As New IO.StreamWriter(fs)
    sw.Write(s)
    sw.Close()
    fs.Close()
    Return True
  End Function

  ''' <summary>
  ''' The file name is taken relative to the project folder; a failed delete is shown to the user
  ''' rather than thrown.
  ''' </summary>
  Friend Sub DeleteASPXFile(ByVal fileName As String)
    Dim f As String = PathToProjectFolder & "\" & fileName
    If IO.File.Exists(f) Then
      Try
        IO.File.Delete(f)
      Catch ex As Exception
        MsgBox("Cannot delete file: " & f)
      End Try
    End If
  End Sub

  ''' <summary>
  ''' Returns the cached index for a known path. Otherwise it draws the image into a new 16x16
  ''' bitmap, adds the bitmap to the store form's image list and caches the new index. An image of
  ''' up to 16x16 is drawn at its own size in the top-left corner; a larger side is scaled down to
  ''' 16, so a 32x32 image becomes 16x16 and a 10x20 image is drawn at 10x16.
  ''' </summary>
  Friend Function AddImageFile(ByVal sAbsImageFile As String) As Integer
    If _customIL.ContainsKey(sAbsImageFile) Then
      Return CType(_customIL(sAbsImageFile), Integer)
    End If

    Dim img As Image
    Dim bmp As Bitmap
    Dim grp As Graphics
    Dim width As Integer
    Dim height As Integer

    Try
      img = Image.FromFile(sAbsImageFile)
      bmp = New Bitmap(ICON_WIDTH, ICON_HEIGHT)
      grp = Graphics.FromImage(bmp)
      width = img.Width
      If width > ICON_WIDTH Then
        width = ICON_WIDTH
      End If
      height = img.Height
      If height > ICON_HEIGHT Then
        height = ICON_HEIGHT
      End If
      grp.DrawImage(img, 0, 0, width, height)
      grp.Dispose()
      ParentForm.frmStore.ImageList1.Images.Add(bmp)
      img.Dispose()
    Catch ex As Exception
      ' Failures return -1 and are not cached, so the same file is tried again on the next call.
      ParentForm.UpdateLog(sAbsImageFile & " does not seem to be a vaild image file.")
      Return -1
    End Try
    ' The new bitmap is taken to be the last entry in the image list.
    Dim imgIdx As Integer = ParentForm.frmStore.ImageList1.Images.Count - 1
    _customIL.Add(sAbsImageFile, imgIdx)
    Return imgIdx
  End Function

End Class
