' Displays one image whose URL arrives as the parameter of a DISPLAY_IMAGE command. The URL is
' kept in session, so the image stays shown across requests until another command reaches the
' panel and hides it.
Imports Microsoft.VisualBasic
Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class ImageDisplay
  Inherits BasePanel

  Private Const IMAGE_PATH_KEY As String = "IMAGE_PATH_KEY"
  Public Property ImagePath() As String
    Get
      Return CStr(Page.Session(IMAGE_PATH_KEY))
    End Get
    Set(ByVal Value As String)
      Page.Session(IMAGE_PATH_KEY) = Value
    End Set
  End Property

  Public Overrides Sub OnProcessCommand(ByVal cmd As String, ByVal target As String, ByVal params As String, ByRef bCancelBubble As Boolean)
    MyBase.OnProcessCommand(cmd, target, params, bCancelBubble)
    If bCancelBubble Then Return

    If cmd = "DISPLAY_IMAGE" Then
      ImagePath = params
      IsVisible = True
      bCancelBubble = True
    Else
      ' Any other command hides the panel but leaves bCancelBubble unset.
      IsVisible = False
    End If
  End Sub

  Protected Overrides Sub OnRenderPanel(ByVal writer As HtmlTextWriter)
    If Not IsVisible OrElse ImagePath Is Nothing Then Return

    Dim _img As New Image
    _img.ImageUrl = ImagePath
    ' The browser knows the image's width, so it caps the image at the panel's width.
    If Not Me.Width.IsEmpty Then _img.Style("max-width") = Me.Width.ToString

    _img.RenderControl(writer)
  End Sub
End Class
