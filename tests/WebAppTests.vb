''' <summary>
''' Tests the server-side pages that the server runs from .shtml files in its folder. These cover a
''' table listing read from the database, form data posted and echoed back, cookies set and read
''' back, and the links shown in the window. Each test starts its own RunningServer and asserts on
''' answer bodies or control values read through UI. One test blocks the window's thread so that two
''' posts are answered while the window is busy.
''' </summary>
Public Class WebAppTests

    <Fact>
    Public Sub TableListingReadsNorthwind()
        Using server As New RunningServer()
            ' A page holding only the tag gives its listing alone. Each Customers row becomes its
            ' fields joined by commas and ending in <br>, while an empty or other table name gives
            ' an empty body.
            File.WriteAllText(server.Folder() & "table.shtml", "<% webapp2 %>")
            Assert.Equal("ALFKI,Alfreds Futterkiste,Maria Anders,Berlin,Germany,<br>" &
                         "ANATR,Ana Trujillo Emparedados y helados,Ana Trujillo,Mexico D.F.,Mexico,<br>" &
                         "AROUT,Around the Horn,Thomas Hardy,London,UK,<br>",
                         RunningServer.Body(server.Get("table.shtml?table_name=Customers")))
            Assert.Equal("", RunningServer.Body(server.Get("table.shtml?table_name=")))
            Assert.Equal("", RunningServer.Body(server.Get("table.shtml?table_name=Orders")))
        End Using
    End Sub

    <Fact>
    Public Sub FormDataIsEchoed()
        Using server As New RunningServer()
            ' "日本語" is sent as its Shift_JIS bytes in uppercase %XX form, so the server must
            ' decode form data as Shift_JIS.
            Dim param2 = String.Concat(RunningServer.SJIS.GetBytes("日本語").Select(Function(b) "%" & b.ToString("X2")))
            ' Content-Length is body.Length because every body posted here is ASCII, so its
            ' character count equals its byte count.
            Dim post = Function(body As String) server.Send("POST /webapp.shtml HTTP/1.1" & vbCrLf & "Host: localhost" & vbCrLf &
                                     "Content-Type: application/x-www-form-urlencoded" & vbCrLf &
                                     "Content-Length: " & body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf & body)
            ' Markup in param1 comes back escaped, and the two values are joined by <br> inside
            ' <b>.
            Assert.Contains("<b>&lt;i&gt;abc&lt;/i&gt;<br>日本語</b>", post("param1=%3Ci%3Eabc%3C%2Fi%3E&param2=" & param2))

            ' two clients at once, while the window is busy: each gets its own values
            Dim release As New ManualResetEvent(False)
            ' The window's thread stays blocked until release is set, so both posts below arrive
            ' while the window cannot run anything.
            server.Form.BeginInvoke(New Action(Sub() release.WaitOne()))
            Dim answers = {"x", "y"}.Select(Function(v) Tasks.Task.Factory.StartNew(Function() post("param1=" & v), Tasks.TaskCreationOptions.LongRunning)).ToArray()
            Thread.Sleep(2000)
            release.Set()
            ' Twelve characters from "<b>" cover exactly "<b>x<br></b>" (3 + 1 + 4 + 4), and each
            ' answer must hold its own value, not the other client's.
            Assert.Equal({"<b>x<br></b>", "<b>y<br></b>"}, answers.Select(Function(a) a.Result.Substring(a.Result.IndexOf("<b>"), 12)))
        End Using
    End Sub

    <Fact>
    Public Sub CookiesAreSetAndReadBack()
        Using server As New RunningServer()
            ' Both cookie values are set in one Set-Cookie header, joined by & and not
            ' percent-encoded.
            Assert.Contains("Set-Cookie: ck_name1=こんにちは&ck_name2=世界のみなさん" & vbCrLf, server.Get("webapp3.shtml"))
            ' Cookie values are read back and shown with their markup escaped.
            Assert.Contains("こんにちは<br>&lt;i&gt;世界のみなさん&lt;/i&gt;",
                            server.Get("webapp3.shtml", "Cookie: ck_name1=こんにちは&ck_name2=<i>世界のみなさん</i>" & vbCrLf))
        End Using
    End Sub

    <Fact>
    Public Sub LinksLeadToTheSamplePages()
        Using server As New RunningServer()
            Dim site = "http://" & Net.Dns.GetHostName() & ":" & server.Port & "/"
            ' Each link carries the full URL with the machine's host name and the server's port.
            Assert.Equal(New Object() {site & "webapp.shtml", site & "webapp3.shtml"},
                         server.UI(Function() New Object() {server.Form.LinkLabel1.Links(0).LinkData, server.Form.LinkLabel2.Links(0).LinkData}))
            Dim page = server.Get("webapp.shtml")
            Assert.StartsWith("HTTP/1.1 200 OK", page)
            Assert.Contains("<title>サンプルWebアプリケーション</title>", page)
            page = server.Get("webapp3.shtml")
            Assert.StartsWith("HTTP/1.1 200 OK", page)
            Assert.Contains("<title>サンプル cookie Webアプリケーション</title>", page)
        End Using
    End Sub
End Class
