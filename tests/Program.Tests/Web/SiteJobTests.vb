Imports System.IO
Imports System.Net

''' <summary>
''' The web site's jobs (W1-W17), as a visitor uses them: pages are requested and MasterFrame
''' commands posted over HTTP to the template site that the Designer made and saved.
''' </summary>
<Collection("site")>
Public Class SiteJobTests
    ''' <summary>
    ''' Gives the tests the site folder, the store file inside it, and the mail log through
    ''' WaitForMail.
    ''' </summary>
    Private ReadOnly _site As SiteFixture
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test has its own client, cookie container
    ''' and site session.
    ''' </summary>
    Private ReadOnly _c As New SiteClient

    Public Sub New(ByVal site As SiteFixture)
        _site = site
        ' This first GET fills Html and Url, which Submit needs: it copies the hidden fields from
        ' Html and posts back to Url.
        _c.Get("default.aspx")
    End Sub

    <Fact>
    Public Sub W01_PageLaysOutThePanelsAndTheCopyrightOnTheFirstGet()
        Assert.Contains("<table id=""_grid_tbl_1""", _c.Html)
        ' These are the panels shown on a first visit. Panel 14 (basket), 16 (image) and 17
        ' (search results) appear only after commands, as later tests show.
        For Each uid As String In {"10", "11", "12", "13", "15", "18", "19"}
            Assert.NotNull(_c.Panel(uid))
        Next
        ' Newlines are replaced because "." in the pattern does not match them. The order shows
        ' panels 12, 13 and 15 rendered inside grid 1, before grid 3, which holds panel 18.
        Assert.Matches("_grid_tbl_1.*pnl_tbl_12.*pnl_tbl_13.*pnl_tbl_15.*_grid_tbl_3.*pnl_tbl_18", _c.Html.Replace(vbLf, " "))
        Assert.Contains("© Your Company Powered by <A href=", _c.Html)
        Assert.Equal("utf-8", _c.Charset)
        _c.PostBack("NAV", "dc(1)", "")
        Assert.DoesNotContain("Powered by", _c.Html)
        ' Virtual pages are sent as UTF-8 too.
        _c.Get("welcome.aspx")
        Assert.Equal("utf-8", _c.Charset)
    End Sub

    <Fact>
    Public Sub W02_TocLinksPostNavAndTheContentShowsThatDocument()
        ' The TOC link must already be on the page, so the post below is one a visitor could make.
        Assert.True(_c.Has("NAV", "dc(3)", ""))
        _c.PostBack("NAV", "dc(3)", "")
        Assert.Contains("We are a small company", _c.Panel("13"))
        ' The TOC panel marks the navigated entry with class "selected".
        Assert.Contains("class=""selected"">About us", _c.Panel("12"))
        ' The full form of the target, with the book, is accepted as well.
        _c.PostBack("NAV", "bk(1):dc(1)", "")
        Assert.Contains("This site is built from the project template", _c.Panel("13"))
    End Sub

    <Fact>
    Public Sub W03_WalkerMovesToTheNextAndPreviousVisibleEntry()
        Assert.True(_c.Has("NAV_FORWARD", "", "") AndAlso _c.Has("NAV_BACKWARD", "", ""))
        ' Going backward from dc(4) lands on About us (dc(3)). Going forward twice from there
        ' stays on the quote form, because it is the last entry the walker reaches.
        _c.PostBack("NAV", "dc(4)", "")
        _c.PostBack("NAV_BACKWARD", "", "")
        Assert.Contains("We are a small company", _c.Panel("13"))
        _c.PostBack("NAV_FORWARD", "", "")
        Assert.Contains("txtQuote", _c.Panel("13"))
        _c.PostBack("NAV_FORWARD", "", "")
        Assert.Contains("txtQuote", _c.Panel("13"))
        _c.PostBack("NAV", "dc(1)", "")
        ' Going backward from the first document leaves Welcome in place.
        _c.PostBack("NAV_BACKWARD", "", "")
        Assert.Contains("<h2>Welcome</h2>", _c.Panel("13"))
        _c.PostBack("NAV_FORWARD", "", "")
        ' Going forward from Welcome lands on the item list, and the response comes from its
        ' virtual page, products.aspx.
        Assert.EndsWith("/products.aspx", _c.Url.AbsolutePath)
        Assert.Contains("Desk lamp", _c.Panel("13"))
    End Sub

    <Fact>
    Public Sub W04_XmlDocumentIsRenderedThroughItsTemplate()
        Assert.Contains("<h2>Welcome</h2>", _c.Panel("13"))
        ' The XML template adds a link to the document's own virtual page.
        Assert.Contains("href=""welcome.aspx"">Link to this page", _c.Panel("13"))
    End Sub

    <Fact>
    Public Sub W05_ItemListPagesAndShowsOneItem()
        _c.PostBack("NAV", "dc(2)", "")
        ' The first page of the list holds Desk lamp and Office chair but not Custom shelving.
        Dim p As String = _c.Panel("13")
        Assert.Contains("Desk lamp", p)
        Assert.Contains("Office chair", p)
        Assert.DoesNotContain("Custom shelving", p)
        ' The first page has no previous link, and its next and last links carry "1" as their
        ' parameter.
        Assert.False(_c.Has("PREV_PAGE", "", ""))
        Assert.True(_c.Has("NEXT_PAGE", "", "1") AndAlso _c.Has("LAST_PAGE", "", "1"))
        _c.PostBack("NEXT_PAGE", "", "1")
        p = _c.Panel("13")
        Assert.Contains("Custom shelving", p)
        Assert.Contains("Cables", p)
        Assert.DoesNotContain("Desk lamp", p)
        ' The second page is the last, so it has no next link.
        Assert.False(_c.Has("NEXT_PAGE", "", "1"))
        _c.PostBack("FIRST_PAGE", "", "")
        Assert.Contains("Desk lamp", _c.Panel("13"))
        ' An em part that names an item switches the list to that item's detail view, which links
        ' back to the list page.
        _c.PostBack("NAV", "bk(1):dc(2):em(P200)", "")
        Assert.Contains("<h3>Office chair</h3>", _c.Panel("13"))
        Assert.Contains("href=""products.aspx"">Back to the list", _c.Panel("13"))
        ' An em value that matches no item shows the plain list with no detail heading.
        _c.PostBack("NAV", "bk(1):dc(2):em(NONE)", "")
        Assert.Contains("Desk lamp", _c.Panel("13"))
        Assert.DoesNotContain("<h3>", _c.Panel("13"))
    End Sub

    <Fact>
    Public Sub W06_HtmlDocumentIsWrittenIntoTheContentCell()
        _c.PostBack("NAV", "dc(3)", "")
        Assert.Contains("<h2>About us</h2>", _c.Panel("13"))
    End Sub

    <Fact>
    Public Sub W07_WebControlDocumentLoadsAndKeepsItsState()
        _c.PostBack("NAV", "dc(4)", "")
        ' Fields of the loaded control are named with the "_pnlContentwebcontact1$" prefix, which
        ' Submit and PostBack use to fill them.
        Assert.Contains("name=""_pnlContentwebcontact1$txtName""", _c.Panel("13"))
        Assert.Contains("-- no items selected --", _c.Panel("13"))
        ' Any postback carries the typed name along, and the control shows it again afterwards.
        _c.PostBack("UPDATE_STATUS", "", "hello", "_pnlContentwebcontact1$txtName", "Ann")
        Assert.Contains("value=""Ann""", _c.Panel("13"))
        File.WriteAllText(Path.Combine(_site.Folder, "second.ascx"), "<%@ Control Language=""vb"" %><p>Second form fields</p>")
        ' A TOC item and a doc with uid 5 are added to the store, pointing to a new .ascx. The
        ' wait ends once the page shows the "Second form" entry.
        WithStore(Function(cfg) cfg.Replace("</toc>", "<tocItem name=""Second form"" cmdName=""NAV"" cmdTarget=""dc(5)"" cmdParams="""" defaultImage="""" selectedImage="""" visible=""true"">" &
                      "<doc uid=""5"" name=""second"" type=""WEB_CONTROL"" sourceFile=""./second.ascx"" templateFile="""" itemTemplateFile="""" itemsInRow=""1"" rowsPerPage=""1"" " &
                      "vpSupport=""false"" vpAddress=""second.aspx"" keywords="""" description="""" title="""" helpText="""" /></tocItem></toc>"), "Second form",
                  Sub()
                      _c.PostBack("NAV", "dc(4)", "")
                      ' Moving from dc(4) to dc(5) replaces the loaded control, so no field of the
                      ' first one is left in the content panel.
                      _c.PostBack("NAV", "dc(5)", "")
                      Assert.Contains("Second form fields", _c.Panel("13"))
                      Assert.DoesNotContain("txtName", _c.Panel("13"))
                  End Sub)
    End Sub

    <Fact>
    Public Sub W08_SearchListsScoredResultsAndClears()
        Assert.Contains("<option value=""Products"">", _c.Html)
        ' Clearing when there are no results still renders the content panel.
        _c.PostBack("CLEAR_SEARCH_RESULTS", "", "")
        Assert.NotNull(_c.Panel("13"))
        _c.PostBack("SEARCH_CLICK", "", "", "search_txtsearch1", "lamp", "search_cbosearch1", "(All)")
        ' Each result line reads "n) [doc] xScore: ...snippet", with the matched word in bold. Its
        ' NAV link points at the matching item.
        Assert.Contains("1) [products] x1: ...desk <B>lamp</B> with a flexible arm", _c.Panel("17"))
        Assert.True(_c.Has("NAV", "bk(1):dc(2):em(P100)", ""))
        ' With the Products category and "the cable", only one result is listed.
        _c.PostBack("SEARCH_CLICK", "", "", "search_txtsearch1", "the cable", "search_cbosearch1", "Products")
        Assert.Contains("1) [products] x3: ...<B>cable</B>s for your desk", _c.Panel("17"))
        Assert.DoesNotContain("2) [", _c.Panel("17"))
        Assert.True(_c.Has("NAV", "bk(1):dc(2):em(G1)", ""))
        _c.PostBack("SEARCH_CLICK", "", "", "search_txtsearch1", "project", "search_cbosearch1", "Articles")
        Assert.Contains("[welcome]", _c.Panel("17"))
        Assert.True(_c.Has("NAV", "bk(1):dc(1)", ""))
        ' Restricting "lamp" to Articles finds nothing, so the no-results text is shown in panel
        ' 17.
        _c.PostBack("SEARCH_CLICK", "", "", "search_txtsearch1", "lamp", "search_cbosearch1", "Articles")
        Assert.Contains("No results found, please try again ...", _c.Panel("17"))
        _c.PostBack("CLEAR_SEARCH_RESULTS", "", "")
        ' After a clear, panel 17 is gone from the page altogether.
        Assert.Null(_c.Panel("17"))
    End Sub

    <Fact>
    Public Sub W09_TitleBarHidesAPanelAndTheCommanderShowsItAgain()
        ' The basket panel starts hidden, and only its show link is on the page.
        Assert.Null(_c.Panel("14"))
        Assert.True(_c.Has("SHOW_PANEL", "pnl_tbl_14", ""))
        Assert.True(_c.Has("HIDE_PANEL", "pnl_tbl_12", ""))
        _c.PostBack("HIDE_PANEL", "pnl_tbl_12", "")
        Assert.Null(_c.Panel("12"))
        Assert.True(_c.Has("SHOW_PANEL", "pnl_tbl_12", ""))
        ' A hidden panel stays hidden on a plain GET in the same session.
        _c.Get("default.aspx")
        Assert.Null(_c.Panel("12"))
        _c.PostBack("SHOW_PANEL", "pnl_tbl_12", "")
        Assert.NotNull(_c.Panel("12"))
        ' Once the panel is shown, its show link is no longer rendered.
        Assert.False(_c.Has("SHOW_PANEL", "pnl_tbl_12", ""))
        _c.PostBack("HIDE_PANEL", "pnl_tbl_13", "")
        Assert.Null(_c.Panel("13"))
        Assert.True(_c.Has("SHOW_PANEL", "pnl_tbl_13", ""))
        _c.PostBack("SHOW_PANEL", "pnl_tbl_13", "")
        ' The content panel, once hidden and shown again, still holds the current document.
        Assert.Contains("This site is built from the project template", _c.Panel("13"))
        _c.PostBack("SEARCH_CLICK", "", "", "search_txtsearch1", "lamp", "search_cbosearch1", "(All)")
        Assert.NotNull(_c.Panel("17"))
        ' Any other command, here UPDATE_STATUS, closes the search results.
        _c.PostBack("UPDATE_STATUS", "", "")
        Assert.Null(_c.Panel("17"))
    End Sub

    <Fact>
    Public Sub W10_StatusShowsTheDocumentHelpTextOrTheUpdatedStatus()
        ' At first the status panel shows the help text of the current document.
        Assert.Contains("Start here: pick a page on the left.", _c.Panel("19"))
        ' The UPDATE_STATUS parameter replaces the status text. Navigating to dc(2) shows that
        ' doc's help text in its place.
        _c.PostBack("UPDATE_STATUS", "", "Saving your basket")
        Assert.Contains("Saving your basket", _c.Panel("19"))
        _c.PostBack("NAV", "dc(2)", "")
        Assert.Contains("Add items to the basket", _c.Panel("19"))
    End Sub

    <Fact>
    Public Sub W11_TransformerRendersItsSourceThroughItsTemplate()
        Assert.Contains("<li>New cables in stock.</li>", _c.Panel("15"))
    End Sub

    <Fact>
    Public Sub W12_ImageDisplayShowsTheImageUntilAnotherCommand()
        ' The image panel is absent until a DISPLAY_IMAGE command. The item detail offers that
        ' command with the image path as its parameter.
        Assert.Null(_c.Panel("16"))
        _c.PostBack("NAV", "bk(1):dc(2):em(P100)", "")
        Assert.True(_c.Has("DISPLAY_IMAGE", "", "./mpSys/images/lamp.gif"))
        _c.PostBack("DISPLAY_IMAGE", "", "./mpSys/images/lamp.gif")
        Assert.Contains("src=""./mpSys/images/lamp.gif""", _c.Panel("16"))
        ' The next command of any kind removes the image panel again.
        _c.PostBack("UPDATE_STATUS", "", "")
        Assert.Null(_c.Panel("16"))
    End Sub

    <Fact>
    Public Sub W13_BasketAddsUpdatesRemovesClearsAndSends()
        _c.PostBack("NAV", "dc(2)", "")
        _c.PostBack("ADD_TO_BASKET", "bk(1):dc(2):em(P100)", "")
        _c.PostBack("ADD_TO_BASKET", "bk(1):dc(2):em(P300)", "")
        _c.PostBack("ADD_TO_BASKET", "bk(1):dc(2):em(P420)", "")
        ' P100 added twice gives one line with quantity 2.
        _c.PostBack("ADD_TO_BASKET", "bk(1):dc(2):em(P100)", "")
        Dim p As String = _c.Panel("14")
        ' P100 gives 2 × 24.50 = 49.00, P300 is priced "to quote" and adds nothing, and P420 adds
        ' 9.90, so the total is 58.90.
        Assert.Matches("P100<BR/> \[Desk lamp\].*24\.50.*value=""2"".*P300.*\(to quote\).*P420.*9\.90.*<B>58\.90</B>", p.Replace(vbLf, " "))
        Assert.True(_c.Has("NAV", "bk(1):dc(2):em(G1)", ""))
        _c.PostBack("UPDATE_QTY", "0", "", "txt_qty_0", "3")
        Assert.Contains("<B>83.40</B>", _c.Panel("14"))
        ' REMOVE_LINE names the line by product code, not by index.
        _c.PostBack("REMOVE_LINE", "P300", "")
        Assert.DoesNotContain("P300", _c.Panel("14"))
        _c.PostBack("SEND_BASKET", "", "")
        ' Sending the basket opens the quote form's virtual page, which lists the basket's items.
        Assert.EndsWith("/request-a-quote.aspx", _c.Url.AbsolutePath)
        Assert.Contains("Desk lamp", _c.Panel("13"))
        _c.PostBack("CLEAR_BASKET", "", "")
        Assert.Contains("No items in your basket yet.", _c.Panel("14"))
    End Sub

    <Fact>
    Public Sub W14_QuoteRequestMailsTheSalesAddressAndClearsTheBasket()
        _c.PostBack("ADD_TO_BASKET", "bk(1):dc(2):em(P200)", "")
        _c.PostBack("NAV", "dc(4)", "")
        ' The form renders required validators 1 to 3 for name, email and phone.
        For Each field As String In {"1.controltovalidate = ""_pnlContentwebcontact1_txtName", "2.controltovalidate = ""_pnlContentwebcontact1_txtEmail", "3.controltovalidate = ""_pnlContentwebcontact1_txtPhone"}
            Assert.Contains("_pnlContentwebcontact1_RequiredFieldValidator" & field, _c.Html)
        Next
        Assert.Contains("P200", _c.Panel("13"))
        ' Clicking btnSend is done by posting its name and value with the fields, as a browser
        ' sends the clicked submit button.
        _c.Submit("_pnlContentwebcontact1$txtName", "Ann Lee", "_pnlContentwebcontact1$txtEmail", "Ann@Example.org",
                  "_pnlContentwebcontact1$txtPhone", "555 0101", "_pnlContentwebcontact1$txtComments", "Soon please",
                  "_pnlContentwebcontact1$btnSend", "Send")
        ' The reference shown in the reply has the form E, four digits, then two dash-separated
        ' numbers. The mail is found by that reference.
        Dim qte As String = Text.RegularExpressions.Regex.Match(_c.Html, "Reference No\.[^E]*(E\d{4}-\d+-\d+)").Groups(1).Value
        Assert.NotEqual("", qte)
        Dim mail As String = _site.WaitForMail("Subject: Web Request " & qte)
        Assert.NotNull(mail)
        Assert.Contains("To: <sales@localhost>", mail)
        ' In the mail the sender's address is in lower case, and the name is upper-cased after a
        ' tab.
        Assert.Contains("From: <ann@example.org>", mail)
        Assert.Contains("Name:       " & vbTab & "ANN LEE", mail)
        Assert.Contains("Phone:      " & vbTab & "555 0101", mail)
        ' P200 is the office chair, as the detail view in W05 shows.
        Assert.Contains("Office chair", mail)
        _c.PostBack("NAV", "dc(1)", "")
        ' After a sent request, the basket panel is shown empty.
        _c.PostBack("SHOW_PANEL", "pnl_tbl_14", "")
        Assert.Contains("No items in your basket yet.", _c.Panel("14"))
    End Sub

    <Fact>
    Public Sub W14_AFailedSendShowsTheSupportAddressAndKeepsTheBasket()
        _c.PostBack("ADD_TO_BASKET", "bk(1):dc(2):em(P200)", "")
        _c.PostBack("NAV", "dc(4)", "")
        ' With no SMTP server listening, the send has to fail. Finally restarts it even if Submit
        ' throws, so the tests that follow still get their mail.
        _site.StopSmtp()
        Try
            _c.Submit("_pnlContentwebcontact1$txtName", "Bo", "_pnlContentwebcontact1$txtEmail", "bo@example.org",
                      "_pnlContentwebcontact1$txtPhone", "1", "_pnlContentwebcontact1$btnSend", "Send")
        Finally
            _site.StartSmtp()
        End Try
        Assert.Contains("Problem sending e-mail", _c.Html)
        Assert.Contains("mailto:support@localhost", _c.Html)
        ' The basket is kept after a failed send.
        _c.PostBack("SHOW_PANEL", "pnl_tbl_14", "")
        Assert.Contains("P200", _c.Panel("14"))
    End Sub

    <Fact>
    Public Sub W15_VirtualPagesOpenTheSiteAtTheirDocumentOrItem()
        ' A separate client with no session asks for about-us.aspx, and it is answered 404.
        Assert.Equal(HttpStatusCode.NotFound, New Net.Http.HttpClient().GetAsync("http://127.0.0.1:" & SiteFixture.PORT & "/about-us.aspx").Result.StatusCode)
        _c.Get("request-a-quote.aspx")
        Assert.Contains("txtQuote", _c.Panel("13"))
        Assert.Contains("<TITLE>Request a quote</TITLE>", _c.Html)
        _c.Get("desk-lamp.aspx")
        Assert.Contains("<h3>Desk lamp</h3>", _c.Panel("13"))
        Assert.Contains("<TITLE>Desk lamp</TITLE>", _c.Html)
        ' The item name the fixture changed to non-ASCII letters is served at its own page name,
        ' and the page's title uses it.
        _c.Get("câbles.aspx")
        Assert.Contains("<h3>Câbles</h3>", _c.Panel("13"))
        Assert.Contains("<TITLE>Câbles</TITLE>", _c.Html)
        _c.Get("welcome.aspx")
        ' The doc title the fixture set with non-ASCII letters becomes the title of its virtual
        ' page.
        Assert.Contains("<TITLE>Café Über</TITLE>", _c.Html)
    End Sub

    <Fact>
    Public Sub W16_ErrorPathIsShownAndMailedToSupport()
        _c.Get("default.aspx?aspxerrorpath=/old-page.aspx")
        ' The error path from aspxerrorpath is written in bold on the page.
        Assert.Contains("A minor error occured with your request on page <B>/old-page.aspx</B>", _c.Html)
        ' The same report is mailed to support and includes the full request URL.
        Dim mail As String = _site.WaitForMail("/old-page.aspx</B>")
        Assert.NotNull(mail)
        Assert.Contains("To: <support@localhost>", mail)
        Assert.Contains("http://127.0.0.1:" & SiteFixture.PORT & "/default.aspx?aspxerrorpath=", mail)
        ' An error path of "/x" followed by MasterFrame.GET_ASPX_VER is not reported as an error.
        _c.Get("default.aspx?aspxerrorpath=/x" & Designer_Ver())
        Assert.DoesNotContain("A minor error", _c.Html)
    End Sub

    Private Shared Function Designer_Ver() As String
        Return dalleRix.MasterFrame.GET_ASPX_VER
    End Function

    <Fact>
    Public Sub W16_W17_AChangedStoreIsUsedAndAFailingPanelShowsItsErrorInRed()
        WithStore(Function(cfg) cfg.Replace("Your Company", "Changed Inc").Replace("./mpSys/templates/news.xslt", "./mpSys/templates/missing.xslt").Replace("noLink=""false""", "noLink=""true""").
                      Replace("<panel uid=""19""", "<panel uid=""19"" backgroundColor=""Yellow""").Replace(" templateFile=""./mpSys/templates/itemList.xslt""", ""), "Changed Inc<A HREF=",
                  Sub()
                      Assert.Contains("Changed Inc<A HREF=""http://www.sitebuilder.example/product.aspx""><IMG SRC=""mpSys/images/pxl.gif"" BORDER=""0""></A>", _c.Html)
                      ' The failing transformer writes its exception into its own panel in red,
                      ' and the rest of the page still renders.
                      Assert.Matches("<P style=""color:red;"">Exception: .*missing\.xslt", _c.Panel("15"))
                      Assert.Contains("Start here", _c.Panel("19"))
                      Assert.Contains("background-color:Yellow", _c.Panel("19"))
                      ' A list with no templateFile does not take the one of the doc before it.
                      _c.PostBack("NAV", "dc(2)", "")
                      Assert.DoesNotContain("Desk lamp", _c.Panel("13"))
                  End Sub)
        ' Once the store is put back, the transformer renders its news again.
        _c.Get("default.aspx")
        Assert.Contains("<li>New cables in stock.</li>", _c.Panel("15"))
    End Sub

    ''' <summary>
    ''' Runs the checks while the site uses the changed store (once its page shows the text seen),
    ''' then puts the store back and waits until the site uses it again.
    ''' </summary>
    Private Sub WithStore(ByVal change As Func(Of String, String), ByVal seen As String, ByVal checks As Action)
        ' The site reads its configuration from this file, and the tests see the site pick up
        ' changes to it.
        Dim cfg As String = Path.Combine(_site.Folder, "mpSys/_storeCfg.xml")
        ' The original text is kept so that Finally can write it back even when a check fails, so
        ' later tests run against the template store.
        Dim original As String = File.ReadAllText(cfg)
        Try
            File.WriteAllText(cfg, change(original))
            ' This polls up to 20 times, 250 ms apart, or about 5 s. If the text never shows, the
            ' checks still run and fail on their own assertions.
            For i As Integer = 1 To 20
                If _c.Get("default.aspx").Contains(seen) Then Exit For
                Threading.Thread.Sleep(250)
            Next
            checks()
        Finally
            File.WriteAllText(cfg, original)
            For i As Integer = 1 To 20
                ' A new SiteClient, with a session of its own, waits for the changed text to be
                ' gone before the next test starts.
                If Not New SiteClient().Get("default.aspx").Contains(seen) Then Exit For
                Threading.Thread.Sleep(250)
            Next
        End Try
    End Sub

End Class
