<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The assembly attribute runs these tests one at a time, and each one starts its own window and
''' server on a fresh port.
''' </summary>
Public Class ServerTests

    <Fact>
    Public Sub StartTakesTheSettingsAndAnswers()
        ' Values other than the defaults show that the typed settings were used: an interval of 90
        ' becomes a Timer1.Interval of 90000.
        Using server As New RunningServer(threads:="2", idle:="30", interval:="90")
            File.WriteAllText(server.Folder() & "start.html", "started", RunningServer.SJIS)
            ' One Invoke reads all the control state as an array; the first six items are compared
            ' together and the seventh is the log text.
            Dim state = CType(server.UI(Function() New Object() {
                server.Form.txtPort.Enabled, server.Form.txtThread.Enabled, server.Form.txtTime.Enabled,
                server.Form.txtInterval.Enabled, server.Form.btnStart.Enabled, server.Form.Timer1.Interval,
                server.Form.txtList.Text}), Object())
            Assert.Equal(New Object() {False, False, False, False, False, 90000}, state.Take(6).ToArray())
            Assert.Contains("ポート番号:" & server.Port & vbCrLf, CStr(state(6)))
            Assert.Contains("で起動しました。", CStr(state(6)))
            ' Folder() is joined straight to the file name, so it is expected to end with a path
            ' separator.
            Assert.EndsWith(vbCrLf & vbCrLf & "started", server.Get("start.html"))
        End Using
    End Sub

    <Fact>
    Public Sub StaticPageIsServedWithItsLength()
        Using server As New RunningServer()
            File.WriteAllText(server.Folder() & "static.html", "<p>静的なページ</p>", RunningServer.SJIS)
            Dim answer = server.Get("static.html")
            Dim body = RunningServer.Body(answer)
            Assert.StartsWith("HTTP/1.1 200 OK" & vbCrLf, answer)
            ' Content-Length counts the Shift_JIS bytes of the body, not its characters, so the
            ' two differ for this Japanese text.
            Assert.Contains("Content-Length: " & RunningServer.SJIS.GetByteCount(body) & vbCrLf, answer)
            Assert.Equal("<p>静的なページ</p>", body)

            ' one connection kept alive: a request in two pieces, then a second request
            Using client = server.Connect()
                Dim answers = ""
                Dim buffer(4095) As Byte
                ' The first request is cut inside its path and sent 300 ms apart, so the server
                ' must join the pieces up to the blank line. The second request on the same
                ' connection checks that the connection stays open. These parts are ASCII, so
                ' part.Length equals their byte count.
                For Each part In {"GET /static.ht", "ml HTTP/1.1" & vbCrLf & vbCrLf, "GET /static.html HTTP/1.1" & vbCrLf & vbCrLf}
                    client.GetStream().Write(RunningServer.SJIS.GetBytes(part), 0, part.Length)
                    Thread.Sleep(300)
                Next
                Do
                    Dim n = client.GetStream().Read(buffer, 0, buffer.Length)
                    Assert.NotEqual(0, n)
                    answers &= RunningServer.SJIS.GetString(buffer, 0, n)
                Loop Until answers.Split({body}, StringSplitOptions.None).Length = 3
            End Using

            Dim missing = server.Send("GET /missing.html HTTP/1.1" & vbCrLf & vbCrLf)
            Assert.StartsWith("HTTP/1.1 404 Not Found" & vbCrLf, missing)
            ' The 404 answer must not carry exception text.
            Assert.DoesNotContain("Exception", missing)

            ' a block with no space is no request: it is answered, and the server goes on
            server.Send("HELLO" & vbCrLf & vbCrLf)
            ' The answer to the malformed block is ignored; this request checks that the server
            ' still serves.
            Assert.Equal(body, RunningServer.Body(server.Get("static.html")))
        End Using
    End Sub

    <Fact>
    Public Sub ContentFileIsSentAndTheConnectionClosed()
        Using server As New RunningServer()
            ' The bytes include zero and values above 127, so the answer is compared byte by byte
            ' through SendBytes rather than as text.
            Dim png = New Byte() {&H89, &H50, &H4E, &H47, 0, &HFF, &H80, 10}
            File.WriteAllBytes(server.Folder() & "b.png", png)
            ' The file is held open by another reader while it is served, so the server's open
            ' must allow that reader to share it.
            Using otherReader = File.OpenRead(server.Folder() & "b.png")
                ' Even though the request does not ask for it, the server must send Connection:
                ' close after the file, or SendBytes would wait until its timeout.
                Assert.Equal(RunningServer.SJIS.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Length: 8" & vbCrLf & "Connection: close" & vbCrLf &
                                                         "Content-Type: image/png" & vbCrLf & vbCrLf).Concat(png),
                             server.SendBytes("GET /b.png HTTP/1.1" & vbCrLf & "Host: localhost" & vbCrLf & vbCrLf))
            End Using
            ' The database file name is answered with 404 rather than served.
            Assert.StartsWith("HTTP/1.1 404 Not Found", server.Get("Northwind.mdb"))
        End Using
    End Sub

    <Fact>
    Public Sub LogShowsTheRequestAndClearEmptiesIt()
        Using server As New RunningServer()
            server.Get("logged.html")
            ' The log shows the request line as it was received.
            Assert.Contains("GET /logged.html HTTP/1.1", CStr(server.UI(Function() server.Form.txtList.Text)))
            Assert.Equal("", server.UI(Function()
                                           server.Form.btnClear.PerformClick()
                                           Return server.Form.txtList.Text
                                       End Function))
        End Using
    End Sub

    <Fact>
    Public Sub IdleConnectionIsClosed()
        ' With an idle time and a check interval of 1 second, a connection that sends nothing must
        ' be closed within 5 seconds; Read returns 0 when that happens.
        Using server As New RunningServer(idle:="1", interval:="1")
            Using client = server.Connect()
                Dim watch = Diagnostics.Stopwatch.StartNew()
                Assert.Equal(0, client.GetStream().Read(New Byte(9) {}, 0, 10))
                Assert.True(watch.ElapsedMilliseconds < 5000)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ClosingTheWindowStopsTheServer()
        Dim server As New RunningServer()
        ' Once the window is closed, the request must get no bytes: either the read finds the
        ' connection closed, or the stream throws an IOException.
        server.Dispose()
        Dim answer As Byte()
        Try
            answer = server.SendBytes("GET /closed.html HTTP/1.1" & vbCrLf & vbCrLf)
        Catch ex As IOException
            answer = New Byte() {}
        End Try
        Assert.Empty(answer)
    End Sub
End Class
