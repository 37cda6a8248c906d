' Shows a session-held shopping basket as an HTML table and changes it in response to postback
' commands. The basket lives in Session under CartItemsCollection.CART_ITEMS_KEY, so every request
' in a session sees the same lines. OnProcessCommand runs on a postback and adds, updates, removes
' or clears lines. OnRenderPanel then draws the result, with buttons whose onclick scripts post
' those same commands back. Rows in the drawn table carry the indexes and UIDs that the commands
' use to find their line.
Option Strict On
Option Explicit On

Imports dalleRix
Imports System
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Drawing
Imports SharedLib

Public Class ShoppingCart
    Inherits BasePanel

    ''' <summary>
    ''' Cell count for every row the renderer builds; cell indexes 0 to 5 below depend on it being
    ''' 6.
    ''' </summary>
    Private Const COLUMN_NUMBER As Byte = 6
    ''' <summary>
    ''' The getter creates an empty collection on first access, so callers never need to test for
    ''' Nothing; assigning Nothing just makes the next read start a fresh basket.
    ''' </summary>
    Public Property Items() As CartItemsCollection
        Get
            If (Page.Session(CartItemsCollection.CART_ITEMS_KEY) Is Nothing) Then
                Page.Session(CartItemsCollection.CART_ITEMS_KEY) = New CartItemsCollection()
            End If
            Return CType(Page.Session(CartItemsCollection.CART_ITEMS_KEY), CartItemsCollection)
        End Get
        Set(ByVal Value As CartItemsCollection)
            Page.Session(CartItemsCollection.CART_ITEMS_KEY) = Value
        End Set
    End Property

    ''' <summary>
    ''' Swaps to the orange basket icon when the session basket already has lines; PreRender repeats
    ''' this after commands have run.
    ''' </summary>
    Private Sub ShoppingCart_Load(sender As Object, e As EventArgs) Handles _
                    MyBase.Load
        If Items.Count > 0 Then
            IconFile = "./mpsys/images/icoBasket_orange.gif"
        End If
    End Sub

    ''' <summary>
    ''' Process basket commands
    ''' </summary>
    Public Overrides Sub OnProcessCommand(cmd As String, target As String, params As String, ByRef bCancelBubble As Boolean)
        ' The base class gets the command first; if it cancels bubbling, the basket neither
        ' handles the command nor changes visibility.
        MyBase.OnProcessCommand(cmd, target, params, bCancelBubble)
        If (bCancelBubble = True) Then Exit Sub

        IsVisible = True

        ' Target is parsed into book, document and element UIDs; a part equal to
        ' CommandTarget.DEFAULT_PARAMETER means the book or document currently open.
        If (cmd = "ADD_TO_BASKET") Then
            If (Items.Count > 0) Then
                ' Only fires when the basket was already non-empty; the PreRender handler covers
                ' the first item added.
                IconFile = "./mpsys/images/icoBasket_orange.gif"
            End If

            Dim targInfo As New CommandTarget(target)

            Dim bk As Book
            Dim doc As BaseDoc
            If (targInfo.BookUID = CommandTarget.DEFAULT_PARAMETER) Then
                bk = MyManager.CurrentBook
            Else
                bk = MyManager.Store.Item(targInfo.BookUID)
            End If

            If (targInfo.DocUID = CommandTarget.DEFAULT_PARAMETER) Then
                doc = MyManager.CurrentDoc
            Else
                doc = bk.Item(targInfo.DocUID)
            End If
            Dim record As System.Xml.XmlNode
            record = doc.GetElement(targInfo.ElementUID)
            ' An element UID that resolves to no node adds nothing, yet bubbling is still
            ' cancelled.
            If Not (record Is Nothing) Then
                Dim itemUID As String
                Dim itemName As String
                Dim itemPrice As Double

                ' The record is expected to carry uid and name attributes.
                itemUID = record.Attributes("uid").Value
                itemName = record.Attributes("name").Value
                ' -1 marks a missing or unparsable price; the renderer shows any price of 0 or
                ' below as "(to quote)".
                itemPrice = -1
                Dim parItm As System.Xml.XmlNode
                Try
                    ' A param child labelled price or Price wins; a plain price child is the
                    ' fallback, and a conversion failure in either falls back to -1.
                    parItm = record.SelectSingleNode("param[@label='price' or @label='Price']")
                    If Not (parItm Is Nothing) Then
                        itemPrice = CType(parItm.InnerText, Double)
                    Else
                        parItm = record.SelectSingleNode("price")
                        If Not (parItm Is Nothing) Then
                            itemPrice = CType(parItm.InnerText, Double)
                        End If
                    End If
                Catch ex As Exception
                    itemPrice = -1
                End Try

                ' If the item sits inside a productGroup, the line's link target uses that group's
                ' uid instead of the item's own.
                parItm = record.SelectSingleNode("ancestor::productGroup")

                If Not (parItm Is Nothing) Then
                    record = parItm
                End If

                Dim itemGroupUID As String
                itemGroupUID = record.Attributes("uid").Value
                Dim trg2 As SharedLib.CommandTarget

                trg2 = New SharedLib.CommandTarget(bk.UID, doc.UID, itemGroupUID)

                ' Each add creates a new line with quantity 1; the stored target string is what
                ' the rendered link later navigates to.
                Dim itm As dalleRix.CartItem = New CartItem( _
                                                itemUID, itemName, _
                                                1, itemPrice, trg2.ToString())
                Items.Add(itm)

            End If

            bCancelBubble = True
        ElseIf (cmd = "UPDATE_QTY") Then

            ' Target is the zero-based line index, and the quantity comes from the form field
            ' named after it. Rendering gives the textbox for line i the ID txt_qty_i, so target
            ' "2" reads txt_qty_2. An out-of-range index, non-numeric text or a negative value
            ' leaves the line unchanged. Zero is accepted and keeps the line.
            If (Items.Count > 0) Then
                Dim strQty As String
                Dim iQty As Integer
                Dim iLine As Integer
                strQty = Page.Request.Form("txt_qty_" & target)
                If Integer.TryParse(target, iLine) AndAlso iLine >= 0 AndAlso iLine < Items.Count _
                        AndAlso Integer.TryParse(strQty, iQty) AndAlso iQty >= 0 Then
                    Items(iLine).ItemQty = iQty
                End If
            End If

            bCancelBubble = True
        ElseIf (cmd = "REMOVE_LINE") Then

            ' Target is an item UID; only the first matching line is removed, and Exit For stops
            ' the loop before the shrunken collection is indexed past its end.
            Dim iCount As Integer
            Dim itm As dalleRix.CartItem
            iCount = Items.Count
            For i As Integer = 0 To (iCount - 1)
                itm = Items(i)
                If (itm.ItemUID = target) Then
                    Items.RemoveAt(i)
                    Exit For
                End If
            Next

            bCancelBubble = True
        ElseIf (cmd = "CLEAR_BASKET") Then

            Items.Clear()

            bCancelBubble = True
        ElseIf (cmd = "SEND_BASKET") Then

        Else
            ' Any command the basket does not recognise hides the panel.
            IsVisible = False
        End If
    End Sub

    ''' <summary>
    ''' Runs after command processing, so a basket filled during this postback still gets the orange
    ''' icon.
    ''' </summary>
    Private Sub ShoppingCart_PreRender(sender As Object, e As EventArgs) Handles _
                    MyBase.PreRender
        If Items.Count > 0 Then
            IconFile = "./mpsys/images/icoBasket_orange.gif"
        End If
    End Sub

    ''' <summary>
    ''' Builds a fresh Table control on each render and writes it straight to the output rather than
    ''' adding it to the control tree.
    ''' </summary>
    Protected Overrides Sub OnRenderPanel(writer As HtmlTextWriter)
        Dim tbl1 As New Table()
        Dim rowInd As Integer
        tbl1.ID = "S_C_TBL1"
        tbl1.CssClass = "shoppingCartTable"

        Dim refs As PostbackRefProvider
        refs = New PostbackRefProvider(MyManager)

        ' An empty basket shows a single cell holding the defaultMessage option when set, else a
        ' built-in centred message.
        If (Items.Count < 1) Then
            Dim defMsg As String = "<CENTER>Your Basket is empty.</CENTER>"
            If Not (Options("defaultMessage") Is Nothing) Then
                defMsg = Options("defaultMessage")
            End If
            tbl1.Rows.Add(New TableRow())

            tbl1.Rows(0).Cells.Add(New TableCell())
            tbl1.Rows(0).Cells(0).Text = defMsg
        Else
            '-- build the header
            tbl1.Rows.Add(New TableRow()) : rowInd = tbl1.Rows.Count - 1
            With tbl1.Rows(rowInd)
                .CssClass = "shoppingCartHeader"
            End With
            ' The header row gets the same six cells as the item rows so the columns line up.
            For iCell As Integer = 0 To COLUMN_NUMBER - 1
                tbl1.Rows(rowInd).Cells.Add(New TableCell())
            Next

            Dim txtlbl As Label
            txtlbl = New Label()
            txtlbl.Text = "&nbsp;#&nbsp;"
            tbl1.Rows(rowInd).Cells(0).Controls.Add(txtlbl)

            txtlbl = New Label()
            txtlbl.Text = "Part No / Description"
            tbl1.Rows(rowInd).Cells(1).Controls.Add(txtlbl)

            txtlbl = New Label()
            txtlbl.Text = "Unit Price"
            tbl1.Rows(rowInd).Cells(2).Controls.Add(txtlbl)

            txtlbl = New Label()
            txtlbl.Text = "Qty"
            tbl1.Rows(rowInd).Cells(3).Controls.Add(txtlbl)


            txtlbl = New Label()
            txtlbl.Text = " "
            tbl1.Rows(rowInd).Cells(4).Controls.Add(txtlbl)


            txtlbl = New Label()
            txtlbl.Text = " "
            tbl1.Rows(rowInd).Cells(5).Controls.Add(txtlbl)


            Dim itm As dalleRix.CartItem
            Dim txtLnk As HyperLink
            ' One row per line; rowInd is i+1 because of the header, which is why the button IDs
            ' differ from the textbox ID.
            For i As Integer = 0 To (Items.Count - 1)
                tbl1.Rows.Add(New TableRow()) : rowInd = tbl1.Rows.Count - 1
                With tbl1.Rows(rowInd)
                    For iCell As Integer = 0 To COLUMN_NUMBER - 1
                        Dim c As TableCell
                        c = New TableCell()
                        c.CssClass = "shoppingCartCell"
                        tbl1.Rows(rowInd).Cells.Add(c)
                    Next
                End With
                itm = Items(i)
                txtlbl = New Label()
                txtlbl.Text = (i + 1).ToString()
                tbl1.Rows(rowInd).Cells(0).Controls.Add(txtlbl)
                tbl1.Rows(rowInd).Cells(0).HorizontalAlign = HorizontalAlign.Center

                txtLnk = New HyperLink()
                txtLnk.Text = itm.ItemUID & "<BR/> [" & itm.ItemName & "]"
                txtLnk.ForeColor = Color.Blue
                txtLnk.Font.Name = "Tahoma, Arial"
                txtLnk.Font.Size = FontUnit.Point(9)
                txtLnk.Style.Add("cursor", "hand")
                ' A target beginning with "." is used as a plain URL; any other target becomes a
                ' NAV postback through the manager.
                If (itm.CmdTarget(0) = "."c) Then
                    txtLnk.NavigateUrl = itm.CmdTarget
                Else
                    txtLnk.Attributes.Add("onclick", _
                                    refs.getPostbackRef("NAV", itm.CmdTarget, ""))
                End If
                tbl1.Rows(rowInd).Cells(1).Controls.Add(txtLnk)

                txtlbl = New Label

                If (itm.ItemPrice <= 0) Then
                    txtlbl.Text = "(to quote)"
                Else
                    ' For example 1234.5 renders as "1,234.50".
                    txtlbl.Text = itm.ItemPrice.ToString("###,##0.00")
                End If

                tbl1.Rows(rowInd).Cells(2).Controls.Add(txtlbl)
                tbl1.Rows(rowInd).Cells(2).HorizontalAlign = HorizontalAlign.Right

                Dim btn As Button
                Dim txtQty As TextBox
                txtQty = New TextBox()
                ' This ID must stay in step with the "txt_qty_" & target lookup in the UPDATE_QTY
                ' branch.
                txtQty.ID = "txt_qty_" & i.ToString()
                txtQty.Text = itm.ItemQty.ToString()
                txtQty.Width = Unit.Pixel(50)
                tbl1.Rows(rowInd).Cells(3).Controls.Add(txtQty)
                tbl1.Rows(rowInd).Cells(3).HorizontalAlign = HorizontalAlign.Right


                btn = New Button()
                btn.ID = "btn_upd_" & rowInd.ToString()
                btn.Text = "Update Qty"
                btn.CssClass = "shoppingCartButton"
                ' Posts the zero-based line index, not rowInd, so it lines up with Items(iLine).
                btn.Attributes.Add("onclick", refs.getPostbackRef("UPDATE_QTY", i.ToString(), ""))
                tbl1.Rows(rowInd).Cells(4).Controls.Add(btn)
                tbl1.Rows(rowInd).Cells(4).HorizontalAlign = HorizontalAlign.Center

                btn = New Button()
                btn.ID = "btn_rem_" & rowInd.ToString()
                btn.Text = "Remove Line"
                btn.CssClass = "shoppingCartButton"
                ' Posts the item UID, so REMOVE_LINE finds its line by UID rather than by
                ' position.
                btn.Attributes.Add("onclick", refs.getPostbackRef("REMOVE_LINE", itm.ItemUID, ""))
                tbl1.Rows(rowInd).Cells(5).Controls.Add(btn)
                tbl1.Rows(rowInd).Cells(5).HorizontalAlign = HorizontalAlign.Center
            Next
            ' Total row: the label goes in cell 1 and the amount from Items.Total in cell 2, under
            ' the unit price column.
            tbl1.Rows.Add(New TableRow()) : rowInd = tbl1.Rows.Count - 1
            Dim c1 As TableCell
            For iCell As Integer = 0 To COLUMN_NUMBER - 1
                c1 = New TableCell()
                c1.Text = "&nbsp;"
                tbl1.Rows(rowInd).Cells.Add(c1)
            Next
            txtlbl = New Label()
            txtlbl.Text = "<BR/><B>Total:</B>"
            tbl1.Rows(rowInd).Cells(1).HorizontalAlign = HorizontalAlign.Right
            tbl1.Rows(rowInd).Cells(1).Controls.Add(txtlbl)
            txtlbl = New Label()
            txtlbl.Text = "<BR/><B>" & Items.Total.ToString("###,##0.00") & "</B>"
            tbl1.Rows(rowInd).Cells(2).HorizontalAlign = HorizontalAlign.Right
            tbl1.Rows(rowInd).Cells(2).Controls.Add(txtlbl)

            ' Action row with Remove All on the left and Send in the last column; Send posts
            ' SEND_BASKET, which OnProcessCommand does not act on.
            tbl1.Rows.Add(New TableRow()) : rowInd = tbl1.Rows.Count - 1
            For iCell As Integer = 0 To COLUMN_NUMBER - 1
                c1 = New TableCell()
                c1.Text = "&nbsp;"
                tbl1.Rows(rowInd).Cells.Add(c1)
            Next
            Dim btn1 As Button
            btn1 = New Button()
            btn1.Text = "Remove All"
            btn1.CssClass = "shoppingCartButton"
            btn1.Attributes.Add("onclick", refs.getPostbackRef("CLEAR_BASKET", "", ""))
            tbl1.Rows(rowInd).Cells(1).Controls.Add(btn1)
            tbl1.Rows(rowInd).Cells(1).HorizontalAlign = HorizontalAlign.Left

            btn1 = New Button()
            btn1.Text = "Send"
            btn1.CssClass = "shoppingCartButton"
            btn1.Attributes.Add("onclick", refs.getPostbackRef("SEND_BASKET", "", ""))
            tbl1.Rows(rowInd).Cells(5).Controls.Add(btn1)
            tbl1.Rows(rowInd).Cells(5).HorizontalAlign = HorizontalAlign.Center
        End If

        tbl1.RenderControl(writer)
    End Sub
End Class
