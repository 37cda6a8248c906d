Imports System.IO
Imports Designer_0_02

''' <summary>
''' The rules the Designer's jobs rest on: accept lists and validation, panel locations, project
''' paths, UID counters, the recent list, and saving and loading the store.
''' </summary>
<Collection("designer")>
Public Class DesignerRuleTests
    Inherits DesignerWindow

    ''' <summary>
    ''' Book.CanAccept is asked about three kinds of child. Then Validate is made to fail three
    ''' ways: a NAV item with no target, an item with no command name, and a book with none of its
    ''' required children.
    ''' </summary>
    <Fact>
    Public Sub AcceptListsLimitChildrenAndValidateNamesTheMissingType()
        Dim prj As WebProject = NewProject(_frm, "r1")
        Dim book As Book = Find(Of Book)(prj.MyStore)
        ' A new TOCItemsCollection gets the max-constraint status rather than STATUS_CANNOT, so
        ' the book takes that type but already holds as many as allowed; a Doc is refused
        ' outright, and a PanelsSetupFolder is accepted.
        Assert.Equal(BaseElement.ACCEPT_STATUS.STATUS_MAX_CONSTRAING, book.CanAccept(New TOCItemsCollection))
        Assert.Equal(BaseElement.ACCEPT_STATUS.STATUS_CANNOT, book.CanAccept(New Doc))
        Assert.Equal(BaseElement.ACCEPT_STATUS.STATUS_OK, book.CanAccept(New PanelsSetupFolder))
        Dim item As TOCItem = Find(Of TOCItem)(book, "About us")
        ' The NAV name with an empty target makes the target message the one Validate shows;
        ' clearing the name afterwards brings up the name message instead.
        item.CommandName = "NAV"
        item.CommandTarget = ""
        ' MessageOf clicks OK on the single box Validate opens and returns its text, so a check
        ' that shows no box would fail here with no message.
        Assert.Contains("Command target not specified", MessageOf(Sub() prj.Validate(), "OK"))
        item.CommandName = ""
        Assert.Contains("Command name not specified", MessageOf(Sub() prj.Validate(), "OK"))
        ' The item goes first, then the collection itself, so the book is left with no
        ' TOCItemsCollection at all.
        item.Remove()
        Dim toc As TOCItemsCollection = Find(Of TOCItemsCollection)(book)
        toc.Remove()
        ' Validate returns False here, and its message names both types by their full .NET names
        ' together with the minimum count of 1.
        Assert.Contains("Designer_0_02.Book must have at least 1 item(s) of type Designer_0_02.TOCItemsCollection", MessageOf(Sub() Assert.False(prj.Validate()), "OK"))
        ' After the failure the book that broke the rule is the selected node in the store's tree
        ' view.
        Assert.Same(book, _frm.frmStore.TreeView1.SelectedNode)
    End Sub

    <Fact>
    Public Sub PanelLocationIsKeptAsOneDigitRowAndColumn()
        Dim p As New Panel
        ' Each pair is an input and the location kept: " 3 : 7 " is trimmed to "3:7"; "12:4" has a
        ' two-digit row, so the row falls to 0 and the column 4 stays; "5" has no colon, giving
        ' "0:0"; "a:2" has a non-digit row, giving "0:2".
        For Each pair As String() In {({" 3 : 7 ", "3:7"}), ({"12:4", "0:4"}), ({"5", "0:0"}), ({"a:2", "0:2"}), ({"9:4", "9:4"})}
            p.Location = pair(0)
            Assert.Equal(pair(1), p.Location)
        Next
    End Sub

    <Fact>
    Public Sub ProjectPathsAreStoredRelativeToTheProjectFolder()
        Dim prj As WebProject = NewProject(_frm, "r3")
        ' The project folder at the front of an absolute path is replaced by "." to give a
        ' relative path.
        Assert.Equal("./mpSys/images/a.gif", prj.ConvertPath2Relative(prj.PathToProjectFolder & "/mpSys/images/a.gif"))
        ' Backslashes in an already relative path are turned into forward slashes.
        Assert.Equal("./content/a.xml", prj.ConvertPath2Relative("./content\a.xml"))
        Assert.Equal(prj.PathToProjectFolder & "/content/a.xml", prj.ConvertPath2Absolute("./content/a.xml"))
        ' "./" alone maps to an empty string, not to the project folder.
        Assert.Equal("", prj.ConvertPath2Absolute("./"))
        Dim result As String = Nothing
        ' A path outside the project folder raises a message box, which is answered OK, and the
        ' conversion returns an empty string.
        Assert.Contains("Project files have to be located under the project folder", MessageOf(Sub() result = prj.ConvertPath2Relative("/elsewhere/a.gif"), "OK"))
        Assert.Equal("", result)
    End Sub

    <Fact>
    Public Sub UidsCountUpPerTagAndUnknownTagsAreRefused()
        Dim prj As WebProject = NewProject(_frm, "r4")
        ' In a new project the book counter hands out "2" and then "3".
        Assert.Equal("2", prj.GetUID(New Book))
        Assert.Equal("3", prj.GetUID(New Book))
        Assert.Equal("5", prj.GetUID(New Doc))
        ' After two book UIDs, the UIDs file holds 4 for book, which is the value that comes next.
        Assert.Contains("<uid name=""book"">4</uid>", File.ReadAllText(prj.PathToUIDsFile))
        ' A Book whose TagName has no counter makes GetUID throw a plain Exception that names the
        ' tag.
        Dim odd As New Book With {.TagName = "chapter"}
        Assert.Equal("Unknown field for UID generation: chapter", Assert.Throws(Of Exception)(Function() prj.GetUID(odd)).Message)
    End Sub

    <Fact>
    Public Sub RecentListHoldsEachFileOnceMostRecentFirstAcrossRuns()
        Dim dir As String = Path.Combine(Root, "mru")
        Directory.CreateDirectory(dir)
        Dim mru As New MRUFileManager(dir)
        ' Adding "a" a second time moves it to the front instead of adding a duplicate, which
        ' gives a, c, b.
        For Each f As String In {"a", "b", "c", "a"}
            mru.AddFile(f)
        Next
        Assert.Equal({"a", "c", "b"}, mru.Cast(Of String).ToArray())
        ' Twelve more adds bring 15 names into the list. Only 10 are kept after Save and reload:
        ' f12 at the front down to f3 at the end, so f1, f2, a, c and b are gone.
        For i As Integer = 1 To 12
            mru.AddFile("f" & i)
        Next
        mru.Save()
        Dim again As New MRUFileManager(dir)
        Assert.Equal(10, again.Count)
        Assert.Equal("f12", again.Peek())
        Assert.Equal("f3", again.Cast(Of String).Last())
    End Sub

    <Fact>
    Public Sub SavedStoreLoadsBackWithEveryAttribute()
        Dim prj As WebProject = NewProject(_frm, "r6")
        Dim pnl As Panel = Find(Of Panel)(prj.MyStore)
        ' Three kinds of attribute are set: a Unit width, an option value containing "<", and a
        ' colour.
        pnl.Width = Web.UI.WebControls.Unit.Pixel(200)
        pnl.Options.Add(New PanelOption("note", "a<b"))
        Find(Of PanelLayout)(prj.MyStore).BorderColor = Drawing.Color.FromArgb(&H1A, &H2B, &H3C)
        Dim saved As String = prj.MyStore.Save()
        Assert.True(prj.Save())
        Dim reopened As New WebProject(prj.PathToProjectFile, _frm)
        ' Saving the reloaded store must give exactly the XML saved before the project was
        ' written.
        Assert.Equal(saved, reopened.MyStore.Save())
        Assert.Contains("width=""200px""", saved)
        ' The "<" is escaped as &lt; inside the attribute value.
        Assert.Contains("value=""a&lt;b""", saved)
        ' The colour is written as #RRGGBB from its red 0x1A, green 0x2B and blue 0x3C parts.
        Assert.Contains("borderColor=""#1A2B3C""", saved)
        ' A project just loaded from its file counts as unchanged.
        Assert.False(reopened.IsDirty)
    End Sub

End Class
