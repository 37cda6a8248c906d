Imports dalleRix

Partial Public Class webcontact
    Inherits System.Web.UI.UserControl

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
        ID = ID & "webcontact1"     ' a fix for those people who place multiple instances of the same control on one page 
    End Sub

#End Region

    Public Const MAX_COMMENT_LENGTH As Integer = 4096

    ' usage: drop a quote number tracking to log the timing of mail transmission
    Private Shared MailNumber As Integer = 0
    Private Shared TimeStampStr As String

    Dim _masterFrame As MasterFrame

    ''' <summary>
    ''' This runs on every request, postbacks included, so the quote box always shows the current
    ''' session cart.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        txtQuote.Text = GenerateQuoteText()

        ' find the masterframe object within the parent
        _masterFrame = MasterFrame.FindParent(Me)
    End Sub

    ' generate that text send mail (for items to quote)
    Private Function GenerateQuoteText() As String
        Dim anItem As CartItem
        Dim finalText As String

        ' format
        ' 1. Partno #  Description   qty, Price

        If Items.Count < 1 Then
            finalText = "-- no items selected --"
            Return finalText
        End If

        finalText = " # " & "PartNo".PadRight(25) & "Qty".PadRight(20) & "Price".PadRight(15) & vbNewLine
        finalText &= "======================================================================" & vbNewLine

        For i As Integer = 0 To Items.Count - 1
            anItem = Items(i)
            finalText &= (i + 1).ToString.PadRight(3)
            finalText &= anItem.ItemUID.PadRight(25)
            finalText &= anItem.ItemQty.ToString.PadLeft(10)
            ' A price of zero or less is shown as "(to quote)".
            If anItem.ItemPrice > 0 Then
                ' if price has been assigned already
                finalText &= anItem.ItemPrice.ToString("###,##0.00").PadLeft(20)
            Else
                ' if still need to quote price
                finalText &= "(to quote)".PadLeft(20)
            End If
            finalText &= vbNewLine & "      " & anItem.ItemName & vbNewLine & vbNewLine
        Next

        finalText &= "Total: " & Items.Total.ToString("###,##0.00") & vbNewLine & vbNewLine

        Return finalText
    End Function

    ' first wind down the quote gathering session
    Private Sub btnSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSend.Click
        Dim bQteReqSent As Boolean, finalMsg As String
        ' The number is taken before sending, so a failed send still uses up a number.
        Dim qteNo As String = GetQuoteNumber()

        ' now returning success/fail boolean
        bQteReqSent = SendEmail(qteNo)

        If (bQteReqSent) Then
            ' The cart is cleared only after a successful send, so a failed send leaves the items
            ' in place for a retry.
            Items.Clear()
            finalMsg = "<B><BR/>&nbsp;&nbsp;Thank you for your time and interest to our product.&nbsp;<BR/>"
            finalMsg &= "<BR/>&nbsp;&nbsp;Please save this Reference No. for your records:&nbsp;&nbsp;&nbsp;" & qteNo & "</B>"
        Else
            finalMsg = "<B><BR/> ==> Problem sending e-mail -- please try again later. "
            finalMsg &= "<BR/>If the problem persists, please let our technical support know at "
            finalMsg &= String.Format("<BR/><A href=""mailto:{0}"">{0}</A></B>", _masterFrame.Store.SupportEmail)
        End If

        ' Clearing the controls replaces the whole form with this one label, so the entry fields
        ' are not rendered after a send.
        With Me.Controls
            .Clear()
            Dim recptMsg As New System.Web.UI.WebControls.Label
            recptMsg.Text = finalMsg
            .Add(recptMsg)
        End With

    End Sub

    Public Property Items() As dalleRix.CartItemsCollection
        Get
            ' The cart is created on first use, so the getter never returns Nothing.
            If Page.Session(CartItemsCollection.CART_ITEMS_KEY) Is Nothing Then
                Page.Session(CartItemsCollection.CART_ITEMS_KEY) = New CartItemsCollection
            End If

            Items = CType(Page.Session(CartItemsCollection.CART_ITEMS_KEY), CartItemsCollection)
        End Get
        Set(ByVal Value As CartItemsCollection)
            Page.Session(CartItemsCollection.CART_ITEMS_KEY) = Value
        End Set
    End Property

    Public Function SendEmail(ByVal qteNo As String) As Boolean
        Dim cName As String = txtName.Text.Trim.ToUpper, _
            cCompany As String = txtCompany.Text.Trim.ToUpper, _
            cEmail As String = txtEmail.Text.Trim.ToUpper, _
            cComments As String = txtComments.Text.Trim.ToUpper, _
             eMessage As String, cEmail2 As String, cPhone As String = txtPhone.Text.Trim.ToUpper

        Dim oMailer As Mailer.SMTPMailer

        If cComments.Length > MAX_COMMENT_LENGTH Then
            cComments = cComments.Substring(0, 4095)
        End If

        eMessage = vbNewLine
        eMessage &= "[Customer Information]" & vbNewLine & vbNewLine

        eMessage &= "Name:       " & vbTab & cName & vbNewLine
        eMessage &= "Company:    " & vbTab & cCompany & vbNewLine
        eMessage &= "E-mail:     " & vbTab & cEmail & vbNewLine
        eMessage &= "Phone:      " & vbTab & cPhone & vbNewLine

        eMessage &= vbNewLine & vbNewLine

        eMessage &= "[Sent for quoting]" & vbNewLine
        eMessage &= vbNewLine & GenerateQuoteText() & vbNewLine

        eMessage &= vbNewLine & "[Comments]" & vbNewLine
        eMessage &= vbNewLine & cComments & vbNewLine

        ' The address is lowercased here, while the copy in the message body is uppercased.
        cEmail2 = txtEmail.Text.ToLower.Trim

        oMailer = New Mailer.SMTPMailer(_masterFrame.Store.SMTPServerID)

        ' The Boolean result decides in btnSend_Click whether the cart is cleared.
        Return oMailer.SendMail(_masterFrame.Store.SalesEmail, cEmail2, "Web Request " & qteNo, eMessage, False, System.Web.Mail.MailFormat.Text)
    End Function

    Private Function GetQuoteNumber() As String
        Dim sRet As String

        ' can set timestamp during the start of application
        If TimeStampStr = String.Empty Then
            ' Minutes since midnight, rounded to four digits; 13:30 gives 810, shown as "0810".
            ' Because the field is shared, it is set once per application start.
            TimeStampStr = New TimeSpan(TimeOfDay.Ticks).TotalMinutes.ToString("0000")
        End If

        ' Taken in one step, so two requests at once never get the same number.
        Dim mailNo As Integer = Threading.Interlocked.Increment(MailNumber)

        ' build the string
        sRet = "E"
        ' An example is "E0315-7-0810". MailNumber is shared by all sessions and starts again at 0
        ' when the application restarts.
        sRet &= DateTime.Today.ToString("MMdd") & "-" & mailNo.ToString
        sRet &= "-" & TimeStampStr

        Return sRet
    End Function

End Class
