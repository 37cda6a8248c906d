Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions

''' <summary>
''' A site made the way a user makes one: the Designer's WebProject copies the template and
''' saves it (default.aspx, virtual pages), and stubs/aspnet-host.sh serves it on 127.0.0.1.
''' An SMTP server (aiosmtpd) on 127.0.0.1:25 receives the site's mail.
''' </summary>
Public Class SiteFixture
    Implements IDisposable

    Public Const PORT As Integer = 8090
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "site-tests-" & Process.GetCurrentProcess().Id)
    Public ReadOnly MailLog As String = Folder & ".mail.log"
    Private _smtp As Process

    Public Shared ReadOnly Property RepoRoot() As String
        Get
            Return Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(SiteFixture).Assembly.Location), "../../../.."))
        End Get
    End Property

    Public Sub New()
        Environment.SetEnvironmentVariable("IIS_METABASE", Folder & ".metabase.xml")
        Dim prj As New Designer_0_02.WebProject("shop", Folder, "localhost", "1", "default.aspx", New Designer_0_02.Form_Main)
        ' Letters outside ASCII in a doc title and a list item's name, which go into virtual pages.
        Find(Of Designer_0_02.Doc)(prj.MyStore, "welcome").Title = "Café Über"
        Dim products As String = Path.Combine(Folder, "content/products.xml")
        File.WriteAllText(products, File.ReadAllText(products).Replace("""Cables""", """Câbles"""))
        Assert.True(prj.Save())
        StartSmtp()
        Run("stubs/aspnet-host.sh", "start " & PORT & " /:" & Folder)
        Dim client As New SiteClient()
        For i As Integer = 1 To 60
            Try
                If client.Get("default.aspx").Contains("monoPlane_WebControl1") Then Return
            Catch ex As HttpRequestException
            End Try
            Threading.Thread.Sleep(1000)
        Next
        Throw New Exception("The site did not answer: " & client.Html)
    End Sub

    Public Sub StartSmtp()
        Dim psi As New ProcessStartInfo("/usr/bin/python3", "-m aiosmtpd -n -l 127.0.0.1:25")
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.EnvironmentVariables("PYTHONUNBUFFERED") = "1"
        _smtp = Process.Start(psi)
        AddHandler _smtp.OutputDataReceived, Sub(s, e)
                                                  SyncLock Me
                                                      File.AppendAllText(MailLog, e.Data & vbLf)
                                                  End SyncLock
                                              End Sub
        _smtp.BeginOutputReadLine()
        Threading.Thread.Sleep(1500)
    End Sub

    Public Sub StopSmtp()
        If _smtp Is Nothing Then Return
        _smtp.Kill()
        _smtp.WaitForExit()
        _smtp = Nothing
    End Sub

    ''' <summary>Waits for a received message that contains the text, and returns it.</summary>
    Public Function WaitForMail(ByVal text As String) As String
        For i As Integer = 1 To 50
            SyncLock Me
                If File.Exists(MailLog) Then
                    For Each msg As String In Regex.Split(File.ReadAllText(MailLog), "-+ END MESSAGE -+")
                        If msg.Contains(text) Then Return msg
                    Next
                End If
            End SyncLock
            Threading.Thread.Sleep(200)
        Next
        Return Nothing
    End Function

    Public Shared Sub Run(ByVal script As String, ByVal args As String)
        Dim p As Process = Process.Start(New ProcessStartInfo("bash", Path.Combine(RepoRoot, script) & " " & args) With {.UseShellExecute = False})
        p.WaitForExit()
        Assert.Equal(0, p.ExitCode)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Run("stubs/aspnet-host.sh", "stop " & PORT)
        StopSmtp()
    End Sub
End Class

<CollectionDefinition("site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of SiteFixture)
End Class

''' <summary>
''' A visitor with a browser session: gets pages and posts the page's form back with
''' __doPostBack(MasterFrame, "CMD?target?params") or with a button, as a browser does.
''' </summary>
Public Class SiteClient
    Public Const FRAME As String = "monoPlane_WebControl1"
    Private ReadOnly _http As HttpClient
    Public Html As String
    Public Url As Uri
    Public Charset As String

    Public Sub New()
        Dim handler As New HttpClientHandler With {.CookieContainer = New CookieContainer, .AllowAutoRedirect = True}
        _http = New HttpClient(handler) With {.BaseAddress = New Uri("http://127.0.0.1:" & SiteFixture.PORT & "/"), .Timeout = TimeSpan.FromMinutes(3)}
        _http.DefaultRequestHeaders.Add("User-Agent", "Mozilla/5.0 (X11; Linux x86_64) AppleWebKit/537.36 (KHTML, like Gecko) Chrome/120.0 Safari/537.36")
    End Sub

    Public Function [Get](ByVal page As String) As String
        Return Take(_http.GetAsync(page).Result)
    End Function

    ''' <summary>Posts a MasterFrame command, with the page's other fields as they are.</summary>
    Public Function PostBack(ByVal cmd As String, ByVal target As String, ByVal params As String, ByVal ParamArray fields() As String) As String
        Return Submit(New String() {"__EVENTTARGET", FRAME, "__EVENTARGUMENT", cmd & "?" & target & "?" & params}.Concat(fields).ToArray())
    End Function

    ''' <summary>Posts the form: its hidden fields and the given name / value pairs.</summary>
    Public Function Submit(ByVal ParamArray fields() As String) As String
        Dim form As New List(Of KeyValuePair(Of String, String))
        For Each m As Match In Regex.Matches(Html, "<input[^>]*type=""hidden""[^>]*name=""([^""]+)""[^>]*value=""([^""]*)""")
            If Array.IndexOf(fields, m.Groups(1).Value) < 0 Then form.Add(New KeyValuePair(Of String, String)(m.Groups(1).Value, WebUtility.HtmlDecode(m.Groups(2).Value)))
        Next
        For i As Integer = 0 To fields.Length - 1 Step 2
            form.Add(New KeyValuePair(Of String, String)(fields(i), fields(i + 1)))
        Next
        Return Take(_http.PostAsync(Url, New FormUrlEncodedContent(form)).Result)
    End Function

    ''' <summary>The postback script of a link, as the page renders it.</summary>
    Public Shared Function Ref(ByVal cmd As String, ByVal target As String, ByVal params As String) As String
        Return String.Format("__doPostBack('{0}','{1}?{2}?{3}')", FRAME, cmd, target, params)
    End Function

    Public Function Has(ByVal cmd As String, ByVal target As String, ByVal params As String) As Boolean
        Return WebUtility.HtmlDecode(Html).Contains(Ref(cmd, target, params))
    End Function

    ''' <summary>The text of the panel with this uid (its table), tags left in.</summary>
    Public Function Panel(ByVal uid As String) As String
        Dim m As Match = Regex.Match(Html, "<table id=""pnl_tbl_" & uid & """.*?(?=<table id=""pnl_tbl_|<table id=""_grid_tbl_|$)", RegexOptions.Singleline)
        Return If(m.Success, m.Value, Nothing)
    End Function

    Private Function Take(ByVal r As HttpResponseMessage) As String
        Html = r.Content.ReadAsStringAsync().Result
        Url = r.RequestMessage.RequestUri
        Charset = r.Content.Headers.ContentType.CharSet
        Return Html
    End Function
End Class
