Imports System.Threading
Imports System.IO
Imports System.Data.OleDb
Imports System.Web

Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Windows Forms window that runs a small HTTP server. One accept thread hands each new socket to
''' one of several receive threads through shared fields and reset events. Asynchronous callbacks
''' then read requests, serve files from ServiceDir and expand &lt;% name %&gt; blocks in script
''' pages.
''' </summary>
Public Class Form1

    ''' <summary>
    ''' Entry point; the form and its UI message loop run on a single-threaded apartment thread.
    ''' </summary>
    <STAThread()> _
    Public Shared Sub Main()
        System.Windows.Forms.Application.Run(New Form1)
    End Sub

    ''' <summary>
    ''' The Accept loop waits on this event after each BeginAccept, and CallbackAccept sets it once
    ''' EndAccept has taken the connection, so one accept is pending at a time.
    ''' </summary>
    Dim MREventAccept As New System.Threading.ManualResetEvent(False)

    'スレッドオブジェクト
    Dim AcceptThread As System.Threading.Thread
    ''' <summary>
    ''' _StartService resizes this to _ThreadNumber + 1 slots; slots 0 to _ThreadNumber - 1 hold the
    ''' receive threads.
    ''' </summary>
    Dim ReceiveThread(0) As System.Threading.Thread

    'ユーザーを管理するコレクションオブジェクト　ユーザーの数だけThreadUserが作成される
    Dim ClientAccesses As System.Collections.ArrayList

    ''' <summary>
    ''' Handoff slot: CallbackAccept stores the newly accepted socket here, and the woken Receive
    ''' thread copies it into its StateObject.
    ''' </summary>
    Dim FSocketHandler As New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
    ''' <summary>
    ''' One ManualResetEvent per receive thread, at the same index as the thread.
    ''' </summary>
    Dim MREventReceiveList As System.Collections.ArrayList
    ''' <summary>
    ''' CallbackAccept points this at the event of the receive thread chosen for the new socket
    ''' before setting it.
    ''' </summary>
    Dim MREventReceive As New System.Threading.ManualResetEvent(False)
    ''' <summary>
    ''' Receive sets this after taking a socket, releasing a CallbackAccept that found WaitFlg.Flg =
    ''' 1.
    ''' </summary>
    Dim MREventUser As New System.Threading.ManualResetEvent(False)
    ''' <summary>
    ''' Receive sets this once it has read FSocketHandler; CallbackAccept waits on it before
    ''' returning.
    ''' </summary>
    Dim MREventSocket As New System.Threading.ManualResetEvent(False)
    ''' <summary>
    ''' Flg is 1 while a socket handoff to a receive thread is in progress and 0 once Receive has
    ''' finished it.
    ''' </summary>
    Dim WaitFlg As New WaitFlgObject
    ''' <summary>
    ''' Number of live connections assigned to each receive thread, indexed by thread number; used
    ''' to pick the least-loaded thread.
    ''' </summary>
    Dim ThreadUserCount(0) As Integer
    ''' <summary>
    ''' One-based parallel of ClientAccesses: entry i + 1 holds the receive-thread index of
    ''' ClientAccesses(i); entry 0 is not used.
    ''' </summary>
    Dim Thread_ClientAccesses(0) As Integer
    ''' <summary>
    ''' Same one-based layout as Thread_ClientAccesses, holding the time of last activity that
    ''' Timer1_Tick compares against _TimeOut.
    ''' </summary>
    Dim Time_ClientAccesses(0) As Date
    ''' <summary>
    ''' Counts accepted connections; the modulo value derived from it in CallbackAccept is
    ''' overwritten by the least-loaded choice.
    ''' </summary>
    Dim AcceptCount As Integer = 0

    ''' <summary>
    ''' Used with Me.Invoke to run AppOutputData on the UI thread.
    ''' </summary>
    Private Delegate Sub AsyncServerDelegate()
    ''' <summary>
    ''' Single shared field carrying log text from a worker thread to AppOutputData.
    ''' </summary>
    Dim DispDataBuf As String

    ''スレッド数
    Private _ThreadNumber As Integer = 1
    ''ポート番号
    Private _PortNumber As Integer
    ''タームアウト時間(ミリ秒)
    Private _TimeOut As Integer = 60000
    ''切断しているかを判定する間隔(ミリ秒)
    Private _TimeOutCheckInterval As Integer = 120000
    ''タイムアウトのチェック方法
    ''NoCheck・・・チェックしない
    ''Time・・・時間で判断
    ''Data・・・タイムアウト判定データを送り、ソケットがCloseするかどうかで判断
    Private _TimeOutCheckType As String = "Time"
    ''タイムアウト判定データ
    Private _CheckTimeOutData() As Byte = System.Text.Encoding.Default.GetBytes(" ")

    ''' <summary>
    ''' Bytes requested per BeginReceive; Receive dimensions state.buffer with this upper bound, so
    ''' the array has one spare element.
    ''' </summary>
    Private _buffer_size As Integer = 1024

    Sub New()
        MyBase.New()

        'この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        'InitializeComponent() 呼び出しの後で初期化処理を追加します。

    End Sub

    ''' <summary>
    ''' Reads the settings with Val, so non-numeric text becomes 0; seconds are converted to
    ''' milliseconds, e.g. "60" in txtTime gives _TimeOut = 60000.
    ''' </summary>
    Private Sub btnStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStart.Click

        _ThreadNumber = Val(txtThread.Text)
        _PortNumber = Val(txtPort.Text)
        _TimeOut = Val(txtTime.Text) * 1000
        _TimeOutCheckInterval = Val(txtInterval.Text) * 1000

        ' With no folder configured, files are served from the folder that GetPathName derives
        ' from the executable's location.
        If ServiceDir = "" Then ServiceDir = GetPathName()

        '自分のホスト名を取得する
        Dim myHostName As String = Dns.GetHostName()

        ' Called on the UI thread here, so Me.Invoke runs AppOutputData immediately.
        _OutputData("ポート番号:" + CStr(_PortNumber) + vbCrLf + "Webフォルダ:" + ServiceDir + vbCrLf + "で起動しました。" + vbCrLf)

        ' Makes the first 18 characters of the label clickable, with the URL as LinkData;
        ' LinkLabel2 gets the first 26.
        LinkLabel1.Links.Add(0, 18, "http://" + myHostName + ":" + CStr(_PortNumber) + "/webapp.shtml")
        LinkLabel2.Links.Add(0, 26, "http://" + myHostName + ":" + CStr(_PortNumber) + "/webapp3.shtml")
        _StartService()

        ' Inputs and the start button are disabled so the service starts once; Form1_Closing
        ' checks btnStart.Enabled to know the threads exist.
        txtThread.Enabled = False
        txtPort.Enabled = False
        txtTime.Enabled = False
        txtInterval.Enabled = False
        btnStart.Enabled = False

    End Sub

    ''' <summary>
    ''' Drops the last 13 characters of the running assembly's full path; the result is the
    ''' containing folder with its trailing backslash only when the file name is exactly 13
    ''' characters long.
    ''' </summary>
    Public Function GetPathName() As String
        GetPathName = System.Reflection.Assembly.GetExecutingAssembly.Location
        GetPathName = Strings.Left(GetPathName, Len(GetPathName) - 13)
    End Function

    Private Sub btnClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClear.Click
        '「クリア」ボタンクリック
        txtList.Text = ""
    End Sub

    ''' <summary>
    ''' Marks the link visited and opens its URL with the system's default handler; before start
    ''' there is no LinkData, CStr gives an empty string, and a message is shown instead.
    ''' </summary>
    Private Sub LinkLabel1_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        LinkLabel1.Links(LinkLabel1.Links.IndexOf(e.Link)).Visited = True
        Dim strWebURL As String = CStr(e.Link.LinkData)
        If strWebURL <> vbNullString Then
            Process.Start(strWebURL)
        Else
            MsgBox("Web Serverの開始ボタンをクリックしてください。")
        End If
    End Sub

    ''' <summary>
    ''' Same behaviour as LinkLabel1_LinkClicked, for the second page's link.
    ''' </summary>
    Private Sub LinkLabel2_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel2.LinkClicked
        LinkLabel2.Links(LinkLabel2.Links.IndexOf(e.Link)).Visited = True
        Dim strWebURL As String = CStr(e.Link.LinkData)
        If strWebURL <> vbNullString Then
            Process.Start(strWebURL)
        Else
            MsgBox("Web Serverの開始ボタンをクリックしてください。")
        End If
    End Sub

    ''' <summary>
    ''' Gathers decoded chunks in state.sb until a blank line (CRLF CRLF) ends the headers. Then it
    ''' builds and sends the reply and clears the buffer. Otherwise it reads more into the same
    ''' StringBuilder. Any body bytes already received are part of the text passed on.
    ''' </summary>
    Private Sub AppCallbackReceive(ByVal state As StateObject, ByVal bytesRead As Integer)

        Dim TargetSocket As System.Net.Sockets.Socket = state.workSocket

        ' Encoding.Default is the system ANSI code page, matching the encoding used for file reads
        ' and Content-Length.
        state.sb.Append(System.Text.Encoding.Default.GetString(state.buffer, 0, bytesRead))

        Dim tmpSend As String = state.sb.ToString()
        Dim tmpSP As Integer = InStr(tmpSend, vbCrLf & vbCrLf)

        If tmpSP > 0 Then
            ' Holding this lock serialises GetSendData, which keeps per-request data in the shared
            ' fields GRecBuff, GURLString, GCookie_Header and ConCloseFlg.
            SyncLock ConCloseList
                Dim SendData() As Byte = GetSendData(state.sb.ToString())
                ' The socket is listed before the send starts; AppCallbackSend also locks
                ' ConCloseList, so the completion waits for this block and then finds the socket
                ' to close.
                If ConCloseFlg = True Then ConCloseList.Add(TargetSocket)

                _SendOne(TargetSocket, SendData)

                ' Empties the accumulator so the next request on a kept-alive connection starts
                ' clean; the receive is re-armed only when the connection is not closing.
                state.sb.Remove(0, state.sb.Length)
                '同じ接続の次の要求を受信
                If ConCloseFlg = False Then TargetSocket.BeginReceive(state.buffer, 0, _buffer_size, SocketFlags.None, New AsyncCallback(AddressOf CallbackReceive), state)
            End SyncLock
        Else
            ' Headers are not complete yet, so the next chunk is appended to the same
            ' StringBuilder.
            TargetSocket.BeginReceive(state.buffer, 0, _buffer_size, SocketFlags.None, New AsyncCallback(AddressOf CallbackReceive), state)
        End If
    End Sub

    ''' <summary>
    ''' Root folder for served files; stays empty until btnStart_Click fills it.
    ''' </summary>
    Dim ServiceDir As String = ""
    Dim GCookie_Header As String
    Dim GURLString As String
    Dim GRecBuff As String
    ''' <summary>
    ''' True when the connection must be closed after the current response; set by GetSendData,
    ''' WebAppExec and the error paths, and read by Add_Header.
    ''' </summary>
    Dim ConCloseFlg As Boolean = False
    '送信後に切断するソケット
    Dim ConCloseList As New System.Collections.ArrayList
    ''' <summary>
    ''' Takes the first space-delimited word as the method. GET and POST map the URL to a file under
    ''' ServiceDir and build a full HTTP response as bytes. Every other method gets 501 and a closed
    ''' connection.
    ''' </summary>
    Private Function GetSendData(ByVal strBuf As String) As Byte()

        ' 一度送信したら接続を切る設定解除
        ConCloseFlg = False

        'ブラウザへの応答
        Dim ReadStream As System.IO.BinaryReader
        Dim ReadStreamString As System.IO.StreamReader
        Dim TmpSendBuf As String
        Dim ReadData As Byte()
        Dim UrlStartPos As Integer
        Dim UrlStr As String
        Dim FullPath As String = ""

        ' The trailing CRLF gives FormRequest a terminator for the last field of a POST body.
        GRecBuff = strBuf + vbCrLf
        GCookie_Header = ""
        _OutputData("---Webブラウザから受信した要求---" + vbCrLf + strBuf)
        Select Case UCase(Split(strBuf, " ")(0))
            Case "GET", "POST"
                'connectionの判断
                'postのとき文字列が連結されていることがあるため、GETと切り離し
                If InStr(LCase(strBuf), "connection: close") > 0 Then
                    ConCloseFlg = True
                End If

                ' Path is the text after the first "/" up to the next space. With "GET
                ' /webapp.shtml?x=1 HTTP/1.1", UrlStartPos is 5 and the next space is at 22,
                ' giving "webapp.shtml?x=1". The split then sets GURLString = "x=1" and UrlStr =
                ' "webapp.shtml".
                UrlStartPos = InStr(strBuf, "/")
                UrlStr = Mid(strBuf, UrlStartPos + 1, InStr(UrlStartPos, strBuf, " ") - UrlStartPos - 1)
                Dim tmpUrlStart As Integer = InStr(UrlStr, "?")
                GURLString = ""
                If tmpUrlStart > 0 Then
                    GURLString = Mid(UrlStr, tmpUrlStart + 1)
                    UrlStr = Mid(UrlStr, 1, tmpUrlStart - 1)
                End If
                ' Extension is everything after the first dot, lowercased; with no dot InStr gives
                ' 0 and the whole name is used, so "a.b.html" yields "b.html" and goes to the
                ' binary branch.
                Dim UrlStrEx As String = LCase(Mid(UrlStr, InStr(1, UrlStr, ".") + 1))

                If Mid(Trim(ServiceDir), ServiceDir.Length - 1, 1) <> "\" Then
                    ServiceDir = Trim(ServiceDir) & "\"
                End If

                ' These extensions are read as text and sent with Add_Header's text/html header;
                ' every other file goes to the binary branch.
                If UrlStrEx = "htm" Or UrlStrEx = "html" Or _
                    UrlStrEx = "shtml" Or UrlStrEx = "asp" Or _
                    UrlStrEx = "aspx" Or UrlStrEx = "txt" Or UrlStrEx = "ini" Then
                    'HTMLファイル

                    Try
                        ' ResolveServicePath throws for paths outside ServiceDir or with blocked
                        ' extensions; the catch turns that, like a missing file, into a 404 with
                        ' Connection: close.
                        FullPath = ResolveServicePath(UrlStr)
                        ReadStreamString = New StreamReader(FullPath, System.Text.Encoding.Default)
                        TmpSendBuf = ReadStreamString.ReadToEnd()
                        ReadStreamString.Close()
                    Catch ex As Exception
                        _OutputData(ex.ToString() + vbCrLf)
                        ConCloseFlg = True
                        TmpSendBuf = "HTTP/1.1 404 Not Found" + vbCrLf + "Connection: close" + vbCrLf + vbCrLf + _
                        "404 Not Found"
                        GetSendData = System.Text.Encoding.Default.GetBytes(TmpSendBuf)
                        Exit Function
                    End Try

                    ' Script expansion runs before Add_Header because WebAppExec can set
                    ' ConCloseFlg and GCookie_Header, which Add_Header writes into the headers.
                    If UrlStrEx = "shtml" Or UrlStrEx = "asp" Or UrlStrEx = "aspx" Then

                        'サーバサイドスクリプト記述がある場合、動的に置き換える
                        'SSIは無視
                        TmpSendBuf = WebAppExec(TmpSendBuf)
                    End If

                    TmpSendBuf = Add_Header(TmpSendBuf, FullPath)
                    GetSendData = System.Text.Encoding.Default.GetBytes(TmpSendBuf)
                    _OutputData("---Webブラウザへの応答---" + vbCrLf + TmpSendBuf)
                Else
                    'コンテントへの応答---------------------------------------------------------
                    ConCloseFlg = True

                    Try
                        FullPath = ResolveServicePath(UrlStr)
                        ReadStream = New System.IO.BinaryReader(System.IO.File.Open(FullPath, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read))
                        ' Reads the whole file at once; FileLen supplies the byte count.
                        ReadData = ReadStream.ReadBytes(FileLen(FullPath))
                        ReadStream.Close()
                    Catch ex As Exception
                        _OutputData(ex.ToString() + vbCrLf)
                        TmpSendBuf = "HTTP/1.1 404 Not Found" + vbCrLf + "Connection: close" + vbCrLf + vbCrLf + _
                        "404 Not Found"
                        GetSendData = System.Text.Encoding.Default.GetBytes(TmpSendBuf)
                        Exit Function
                    End Try

                    ' Content-Type comes from MimeMapping by extension; the header text is encoded
                    ' and the raw file bytes are appended unchanged.
                    TmpSendBuf = "HTTP/1.1 200 OK" + vbCrLf + "Content-Length: " + CStr(ReadData.Length) + vbCrLf + "Connection: close" + vbCrLf + _
                    "Content-Type: " + MimeMapping.GetMimeMapping(FullPath) + vbCrLf + vbCrLf
                    GetSendData = System.Text.Encoding.Default.GetBytes(TmpSendBuf).Concat(ReadData).ToArray()
                End If
            Case Else
                ConCloseFlg = True
                ' Any method other than GET or POST gets 501 and the connection is closed.
                GetSendData = System.Text.Encoding.Default.GetBytes("HTTP/1.1 501 Not Implemented" + vbCrLf + "Connection: close" + vbCrLf + vbCrLf)
        End Select
        GRecBuff = ""
    End Function

    ''' <summary>
    ''' Normalises the root to a full path ending in a separator, combines the request path and
    ''' collapses "..". It then rejects any result that no longer starts with the root. The trailing
    ''' separator keeps a sibling such as "web2" from passing a prefix test for "web". For example,
    ''' "../x.txt" resolves outside the root and throws.
    ''' </summary>
    Private Function ResolveServicePath(ByVal relPath As String) As String
        Dim baseDir As String = Path.GetFullPath(Trim(ServiceDir))
        If Not baseDir.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            baseDir = baseDir & Path.DirectorySeparatorChar
        End If
        Dim fullPath As String = Path.GetFullPath(Path.Combine(baseDir, relPath))
        If Not fullPath.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase) Then
            Throw New UnauthorizedAccessException(relPath)
        End If
        'データベースとプログラム自身のファイルは送らない
        If Array.IndexOf(New String() {".mdb", ".exe", ".dll", ".pdb", ".config"}, LCase(Path.GetExtension(fullPath))) >= 0 Then
            Throw New UnauthorizedAccessException(relPath)
        End If
        Return fullPath
    End Function

    ''' <summary>
    ''' Builds a 200 header for a text body. Content-Length is counted with Encoding.Default, the
    ''' same encoding GetSendData uses for the body. A Connection header is added only when
    ''' ConCloseFlg is set. Cookies collected by CookieResponse go into one Set-Cookie line.
    ''' </summary>
    Private Function Add_Header(ByVal strData As String, ByVal strFilePath As String) As String
        Dim tmpStr As String
        tmpStr = "HTTP/1.1 200 OK" + vbCrLf
        tmpStr = tmpStr & "Server: .NET Web Server" + vbCrLf
        ' The "R" format writes the RFC 1123 date pattern.
        tmpStr = tmpStr & "Date: " & Format(Now, "R") & vbCrLf
        tmpStr = tmpStr & "Last-Modified: " & Format(System.IO.File.GetLastWriteTime(strFilePath), "R") & vbCrLf
        tmpStr = tmpStr & "Content-Length: " + CStr(System.Text.Encoding.Default.GetByteCount(strData)) + vbCrLf
        If ConCloseFlg = True Then
            tmpStr = tmpStr & "Connection: close " & vbCrLf
        End If
        tmpStr = tmpStr & "Content-Type: text/html; charset=shift_jis" + vbCrLf
        If GCookie_Header <> "" Then
            tmpStr = tmpStr & "Set-Cookie: " + GCookie_Header + vbCrLf
        End If
        tmpStr = tmpStr & vbCrLf

        Add_Header = tmpStr + strData
    End Function

    '受信データを表示
    Private Sub AppOutputData()
        ' Runs on the UI thread via Invoke; appends to the log box and echoes to the debug output.
        txtList.Text = txtList.Text & DispDataBuf
        System.Diagnostics.Debug.Write(vbCrLf + DispDataBuf)
    End Sub

    Private Sub AppCallbackAccept(ByVal SocketHandler As Socket)
    End Sub

    Private Sub AppDisconnectionUser(ByVal SocketHandler As System.Net.Sockets.Socket)
    End Sub

    ''' <summary>
    ''' After a send completes, closes sockets that GetSendData marked for closing; removing first
    ''' from the list means a socket is handled once.
    ''' </summary>
    Private Sub AppCallbackSend(ByVal SocketHandler As System.Net.Sockets.Socket)

        SyncLock ConCloseList
            If ConCloseList.Contains(SocketHandler) Then
                ConCloseList.Remove(SocketHandler)
                _DisconnectionUser(SocketHandler)
            End If
        End SyncLock
    End Sub

    'テキストボックスに表示するスレッド
    Private Sub _OutputData(ByVal strDisp As String)
        ' Me.Invoke blocks until the UI thread has appended DispDataBuf, so the field is read
        ' before this call returns.
        DispDataBuf = strDisp
        Me.Invoke(New AsyncServerDelegate(AddressOf AppOutputData))
    End Sub

    ''' <summary>
    ''' サービスの開始
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub _StartService()
        Dim uIndex As Integer

        'Timer用のタイマーの設定------------------------------------------------------------------
        Timer1.Interval = _TimeOutCheckInterval

        'Receive用スレッドの生成------------------------------------------------------------------
        'MREventReceiveListの設定
        MREventReceiveList = New System.Collections.ArrayList
        For uIndex = 0 To _ThreadNumber - 1
            MREventReceiveList.Add(New System.Threading.ManualResetEvent(False))

            ReDim Preserve ReceiveThread(uIndex + 1)
            ReDim Preserve ThreadUserCount(uIndex + 1)
            ThreadUserCount(uIndex) = 0

            ReceiveThread(uIndex) = New Thread(AddressOf Receive)
            ' The loop index is passed to Receive as an Object and picks that thread's event.
            ReceiveThread(uIndex).Start(uIndex)
        Next

        'Accept用スレッドの生成------------------------------------------------------------------
        AcceptThread = New Thread(AddressOf Accept)
        AcceptThread.Start()

        If _TimeOutCheckType <> "NoCheck" Then
            Timer1.Enabled = True
        End If
    End Sub


    '接続の受付----------------------------------------------------------------------------------

    ''' <summary>
    ''' クライアントからの接続を受け付ける
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Accept()

        Dim IPAddress As System.Net.IPAddress
        Dim IPHost As IPHostEntry = Dns.Resolve(Dns.GetHostName)
        Dim SocketHandler As Socket
        Dim LocalEndPoint As IPEndPoint

        IPAddress = IPHost.AddressList(0)

        'ローカルのソケットの作成
        LocalEndPoint = New IPEndPoint(IPAddress, _PortNumber)

        'ソケットの作成
        SocketHandler = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        ' The connection collection is created here, so it exists only after the accept thread has
        ' started.
        ClientAccesses = New System.Collections.ArrayList

        'ローカルエンドポイントへの割り当て
        SocketHandler.Bind(LocalEndPoint)
        'リクエスト数
        SocketHandler.Listen(100)

        Do
            MREventAccept.Reset()
            'コールバックメソッドの設定
            SocketHandler.BeginAccept(New AsyncCallback(AddressOf CallbackAccept), SocketHandler)
            MREventAccept.WaitOne()
        Loop

    End Sub

    ''' <summary>
    ''' 接続完了
    ''' </summary>
    ''' <param name="ar"></param>
    ''' <remarks></remarks>
    Private Sub CallbackAccept(ByVal ar As System.IAsyncResult)

        AcceptCount += 1

        Dim uIndex As Integer
        Dim ThreadIndex As Integer = (AcceptCount Mod _ThreadNumber)
        Dim SocketHandler As System.Net.Sockets.Socket
        Dim CountUserCount As Integer
        Dim ThreadUser As Integer

        'Acceptは一度一つのみ
        MREventUser.Reset()

        SyncLock WaitFlg
            If WaitFlg.Flg = 1 Then
                MREventUser.WaitOne()
            End If
            WaitFlg.Flg = 1
        End SyncLock

        'SocketHandlerの設定
        SocketHandler = ar.AsyncState.EndAccept(ar)

        MREventAccept.Set()
        '！ClientAccesses（ユーザーのコレクション）にSocketHandlerを追加
        SyncLock ClientAccesses
            ClientAccesses.Add(SocketHandler)

            '！ReceiveのためのHandlerを設定
            FSocketHandler = SocketHandler

            'ユーザー数の一番少ないスレッド番号のThreadIndexを取得
            CountUserCount = ThreadUserCount(0)
            ThreadUser = 0

            For uIndex = 1 To _ThreadNumber - 1
                If CountUserCount > ThreadUserCount(uIndex) Then
                    CountUserCount = ThreadUserCount(uIndex)
                    ThreadUser = uIndex
                End If
            Next
            ThreadIndex = ThreadUser

            '接続したユーザーのThreadIndexを設定
            ReDim Preserve Thread_ClientAccesses(ClientAccesses.Count)
            ' After Add, Count equals the new socket's zero-based index plus one, matching the
            ' one-based layout of the parallel arrays.
            Thread_ClientAccesses(ClientAccesses.Count) = ThreadIndex

            ThreadUserCount(ThreadIndex) = ThreadUserCount(ThreadIndex) + 1

            ' タイムアウトの初期設定
            ReDim Preserve Time_ClientAccesses(ClientAccesses.Count)
            Time_ClientAccesses(ClientAccesses.Count) = Now
        End SyncLock

        'アプリケーションにコールバック
        AppCallbackAccept(SocketHandler)

        'メンバをReceiveスレッドにコールバック
        MREventReceive = MREventReceiveList(ThreadIndex)

        SyncLock FSocketHandler
            FSocketHandler = SocketHandler
            MREventReceive.Set()
            MREventSocket.WaitOne()
        End SyncLock

    End Sub

    '切断なし受信--------------------------------------------------------------------------------

    'ユーザー受信スレッドの生成
    ''' <summary>
    ''' クライアントからの受信をする
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Receive(ByVal uIndex As Object)

        '！MREventReceiveのスレッドオブジェクトを設定
        Dim MREventReceive As System.Threading.ManualResetEvent = MREventReceiveList(uIndex)

        Do
            MREventReceive.WaitOne()

            '受信時のためのStateObjectを生成
            Dim state As New StateObject
            ' Upper bound _buffer_size gives _buffer_size + 1 bytes; BeginReceive fills at most
            ' _buffer_size.
            ReDim state.buffer(_buffer_size)

            'StateObjectの設定
            state.workSocket = FSocketHandler


            '！MREventSocketにコールバック
            MREventSocket.Set()

            'クライアントからのデータ受信
            FSocketHandler.BeginReceive(state.buffer, 0, _buffer_size, SocketFlags.None, New AsyncCallback(AddressOf CallbackReceive), state)

            MREventReceive.Reset()

            WaitFlg.Flg = 0
            MREventUser.Set()
        Loop

    End Sub

    ''' <summary>
    ''' 受信完了
    ''' </summary>
    ''' <param name="ar"></param>
    ''' <remarks></remarks>
    Private Sub CallbackReceive(ByVal ar As System.IAsyncResult)

        Dim _byteRead As Integer

        'StateObjectの設定
        Dim state As StateObject = CType(ar.AsyncState, StateObject)
        Dim SocketHandler As System.Net.Sockets.Socket = state.workSocket

        'データを受信したかを確認する
        Try
            _byteRead = SocketHandler.EndReceive(ar)
        Catch
        End Try

        If _byteRead > 0 Then
            'アプリケーションにコールバック
            AppCallbackReceive(state, _byteRead)

            'タイムアウトをチェックする場合は、時間を記録
            If _TimeOutCheckType <> "NoCheck" Then
                ' Activity time is refreshed after the request has been handled.
                TimeSet(SocketHandler)
            End If
        End If
    End Sub

    ''' <summary>
    ''' 1ユーザーにデータ送信
    ''' </summary>
    ''' <param name="SocketHandler"></param>
    ''' <param name="byteData"></param>
    ''' <remarks></remarks>
    Private Sub _SendOne(ByVal SocketHandler As System.Net.Sockets.Socket, ByVal byteData() As Byte)
        Dim i As Integer

        Try
            SocketHandler.BeginSend(byteData, 0, byteData.Length, SocketFlags.None, New AsyncCallback(AddressOf CallbackSend), SocketHandler)
        Catch ex As Exception
            SyncLock ClientAccesses
                For i = 0 To ClientAccesses.Count - 1
                    If ClientAccesses(i) Is SocketHandler Then
                        RemoveUser(i)
                        Exit For
                    End If
                Next
            End SyncLock
        End Try
    End Sub

    '全てのユーザーにデータ送信するサブルーチン

    ''' <summary>
    ''' 全てのユーザーにデータ送信(未使用)
    ''' </summary>
    ''' <param name="SocketHandler"></param>
    ''' <param name="byteData"></param>
    ''' <remarks></remarks>
    Private Sub _SendAll(ByVal SocketHandler As System.Net.Sockets.Socket, ByVal byteData() As Byte)
        Dim i As Integer
        Dim RemoveThreadUser(0) As Integer

        For i = 0 To ClientAccesses.Count - 1
            Try
                Dim SH As Socket = ClientAccesses(i)
                SH.BeginSend(byteData, 0, byteData.Length, SocketFlags.None, New AsyncCallback(AddressOf CallbackSend), SH)
            Catch ex As Exception
                ReDim Preserve RemoveThreadUser(UBound(RemoveThreadUser) + 1)
                RemoveThreadUser(UBound(RemoveThreadUser)) = i
            End Try
        Next

        If UBound(RemoveThreadUser) > 0 Then
            For i = UBound(RemoveThreadUser) To 1 Step -1

                'ユーザーコレクションから削除
                RemoveUser(RemoveThreadUser(i))
            Next
        End If
    End Sub

    ''' <summary>
    ''' データの送信完了
    ''' </summary>
    ''' <param name="ar"></param>
    ''' <remarks></remarks>
    Private Sub CallbackSend(ByVal ar As System.IAsyncResult)

        Dim _bytesSent As Integer

        _bytesSent = ar.AsyncState.EndSend(ar)

        If _TimeOutCheckType <> "NoCheck" Then
            TimeSet(CType(ar.AsyncState, System.Net.Sockets.Socket))
        End If

        AppCallbackSend(CType(ar.AsyncState, System.Net.Sockets.Socket))
    End Sub

    'その他のサブルーチン-------------------------------------------------------------------------

    ''' <summary>
    ''' 受信データに時間を設定
    ''' </summary>
    ''' <param name="SocketHandler"></param>
    ''' <remarks></remarks>
    Private Sub TimeSet(ByVal SocketHandler As System.Net.Sockets.Socket)
        Dim i As Integer

        SyncLock ClientAccesses
            For i = 0 To ClientAccesses.Count - 1
                If ClientAccesses(i) Is SocketHandler Then
                    Time_ClientAccesses(i + 1) = Now
                    Exit For
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' ユーザー切断
    ''' </summary>
    ''' <param name="SocketHandler"></param>
    ''' <remarks></remarks>
    Private Sub _DisconnectionUser(ByVal SocketHandler As System.Net.Sockets.Socket)
        Dim i As Integer

        SyncLock ClientAccesses
            For i = 0 To ClientAccesses.Count - 1
                If ClientAccesses(i) Is SocketHandler Then
                    'ユーザーコレクションから削除
                    RemoveUser(i)
                    Exit For
                End If
            Next
        End SyncLock

        AppDisconnectionUser(SocketHandler)
        SocketHandler.Shutdown(SocketShutdown.Both)
        SocketHandler.Close()
    End Sub

    ''' <summary>
    ''' ユーザーコレクションから指定したユーザーを削除する
    ''' </summary>
    ''' <param name="uIndex"></param>
    ''' <remarks></remarks>
    Private Sub RemoveUser(ByVal uIndex As Integer)
        Dim i As Integer

        'そのスレッドのユーザー数を-1
        ThreadUserCount(Thread_ClientAccesses(uIndex + 1)) = ThreadUserCount(Thread_ClientAccesses(uIndex + 1)) - 1

        'ユーザーコレクションのユーザーが切断した順に配列をコピー
        For i = uIndex + 1 To ClientAccesses.Count - 1
            Thread_ClientAccesses(i) = Thread_ClientAccesses(i + 1)
            Time_ClientAccesses(i) = Time_ClientAccesses(i + 1)
        Next

        ClientAccesses.RemoveAt(uIndex)
    End Sub

    ''' <summary>
    ''' Threads exist only after start, which disabled btnStart; they are stopped with Thread.Abort.
    ''' </summary>
    Private Sub Form1_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Dim uIndex As Integer

        'スレッドの終了
        If btnStart.Enabled = False Then
            AcceptThread.Abort()

            For uIndex = 0 To _ThreadNumber - 1
                ReceiveThread(uIndex).Abort()
            Next
        End If

    End Sub

    ''' <summary>
    ''' 時間チェック
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Dim uIndex As Integer
        Dim SockHandler As System.Net.Sockets.Socket

        SyncLock ClientAccesses
            For uIndex = ClientAccesses.Count - 1 To 0 Step -1
                '現在時刻が_TimeOut経っていたら
                If Now > Time_ClientAccesses(uIndex + 1).AddMilliseconds(_TimeOut) Then
                    Try
                        SockHandler = ClientAccesses(uIndex)

                        If _TimeOutCheckType = "Time" Then
                            'ユーザーコレクションから削除
                            RemoveUser(uIndex)
                            SockHandler.Shutdown(SocketShutdown.Both)
                            SockHandler.Close()
                        Else
                            'データを送信し閉じているならば接続が切れていると判断する
                            _SendOne(SockHandler, _CheckTimeOutData)
                        End If

                    Catch ex As Exception
                        _OutputData(vbCrLf + ex.ToString())
                    End Try
                End If
            Next
        End SyncLock

    End Sub

    '関数------------------------------------------------------------------------------------

    ''' <summary>
    ''' webアプリケーションの選択実行
    ''' </summary>
    ''' <param name="strSendBuf"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function WebAppExec(ByVal strSendBuf As String) As String
        Dim StartPos As Integer
        Dim EndPos As Integer
        Dim LastEndPos As Integer
        Dim WebAppName As String = ""
        Dim TmpSend As String = ""

        'WebApp呼び出し

        StartPos = InStr(strSendBuf, "<%")
        If StartPos > 0 Then
            ConCloseFlg = True
        End If
        LastEndPos = 1
        Do Until StartPos <= 0
            TmpSend = TmpSend & Mid(strSendBuf, LastEndPos, StartPos - LastEndPos)
            EndPos = InStr(StartPos, strSendBuf, "%>")
            'WebAppを取り出し
            WebAppName = Trim(Mid(strSendBuf, StartPos + 2, EndPos - StartPos - 2))
            '実行
            TmpSend = TmpSend & SelectWebApp(WebAppName)
            LastEndPos = EndPos + 2
            StartPos = InStr(LastEndPos, strSendBuf, "<%")
        Loop
        TmpSend = TmpSend & Mid(strSendBuf, LastEndPos)

        WebAppExec = TmpSend
    End Function

    'フォームデータの取得
    Private Function UrlRequest(ByVal strSParam As String) As String
        Dim GetPos As Integer
        Dim NextPos As Integer
        Dim tmpStr As String
        Dim SPStr As String

        SPStr = ""
        GetPos = InStr(GURLString, strSParam & "=")
        If GetPos > 0 Then
            NextPos = InStr(GetPos + strSParam.Length + 1, GURLString, "&")
            If NextPos > 0 Then
                tmpStr = Mid(GURLString, GetPos + strSParam.Length + 1, NextPos - (GetPos + strSParam.Length + 1))
            Else
                tmpStr = Mid(GURLString, GetPos + strSParam.Length + 1)
            End If
            SPStr = System.Web.HttpUtility.UrlDecode(tmpStr, System.Text.Encoding.GetEncoding("SHIFT_JIS"))
        End If
        UrlRequest = SPStr
    End Function

    ''' <summary>
    ''' Searches the whole request text, headers and body, so it finds POST fields and also
    ''' name=value pairs in the Cookie header. A value ends at "&amp;" or otherwise at a CRLF, which
    ''' GetSendData guarantees by appending one. With body "param1=ab&amp;param2=c", param2 runs to
    ''' that CRLF and yields "c".
    ''' </summary>
    Private Function FormRequest(ByVal strSParam As String) As String
        Dim GetPos As Integer
        Dim tmpStr As String
        Dim NextPos As Integer
        Dim SPStr As String

        SPStr = ""
        GetPos = InStr(GRecBuff, strSParam & "=")
        If GetPos > 0 Then
            NextPos = InStr(GetPos + strSParam.Length + 1, GRecBuff, "&")
            If NextPos <= 0 Then
                NextPos = InStr(GetPos + strSParam.Length + 1, GRecBuff, vbCrLf)
            End If
            tmpStr = Mid(GRecBuff, GetPos + strSParam.Length + 1, NextPos - (GetPos + strSParam.Length + 1))
            SPStr = System.Web.HttpUtility.UrlDecode(tmpStr, System.Text.Encoding.GetEncoding("SHIFT_JIS"))
        End If
        FormRequest = SPStr
    End Function
    'Cookie保存

    Private Sub CookieResponse(ByVal cname As String, ByVal param As String)
        If GCookie_Header <> "" Then
            GCookie_Header = GCookie_Header + "&"
        End If
        GCookie_Header = GCookie_Header & cname & "=" & param
    End Sub

    ''' <summary>
    ''' Cookie values are read through FormRequest, which scans the Cookie header as part of the
    ''' request text.
    ''' </summary>
    Private Function CookieRequest(ByVal cname As String) As String

        Return FormRequest(cname)
    End Function

    ''' <summary>
    ''' OLE DB connection string for the Jet provider, with the database file in the folder returned
    ''' by GetPathName.
    ''' </summary>
    Public Function GetConnStr() As String
        Return "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + GetPathName() + "Northwind.mdb"
    End Function

    'アプリケーションの選択実行
    Private Function SelectWebApp(ByVal sWebAppName As String) As String
        Select Case LCase(sWebAppName)
            Case "webapp1"
                Return WebApp1()
            Case "webapp2"
                Return WebApp2()
            Case "webapp3"
                Return WebApp3()
            Case "webapp4"
                Return WebApp4()
            Case Else
                Return ""
        End Select
    End Function
    'アプリケーションと呼ばれる関数にpostもしくはgetでわたしたフォームデータを取得し使うことで引数をわたすことができる

    Private Function WebApp1() As String
        Dim TMPParam1 As String
        Dim TMPParam2 As String

        TMPParam1 = FormRequest("param1")
        TMPParam2 = FormRequest("param2")
        WebApp1 = "<b>" & HttpUtility.HtmlEncode(TMPParam1) & "<br>" & HttpUtility.HtmlEncode(TMPParam2) & "</b>"
    End Function

    ''' <summary>
    ''' Dumps every row of the table named by the query parameter, columns comma-separated and rows
    ''' ended by &lt;br&gt;. "]" is stripped so the name stays inside the bracketed identifier. No
    ''' table name, or any database error, yields an empty string. The connection is closed in
    ''' Finally.
    ''' </summary>
    Private Function WebApp2() As String
        Dim OleDbCmd As OleDbCommand
        Dim OleDbCon As System.Data.OleDb.OleDbConnection
        Dim OleDbDab As OleDbDataAdapter
        Dim i As Integer
        Dim j As Integer
        Dim TmpSQL As String
        Dim TmpStrD As String

        TmpStrD = ""
        OleDbCon = New OleDbConnection
        WebApp2 = ""
        If UrlRequest("table_name") = "" Then
        Else
            OleDbCon.ConnectionString = GetConnStr()
            Try
                OleDbCon.Open()
                TmpSQL = "SELECT * FROM [" & Replace(UrlRequest("table_name"), "]", "") & "]"
                OleDbCmd = New OleDbCommand(TmpSQL, OleDbCon)
                OleDbDab = New OleDbDataAdapter
                OleDbDab.SelectCommand = OleDbCmd

                Dim ds As New DataSet()
                OleDbDab.Fill(ds, "WebAppDataTable")
                Dim dt As DataTable = ds.Tables("WebAppDataTable")

                For i = 0 To dt.Rows.Count - 1
                    For j = 0 To dt.Columns.Count - 1
                        TmpStrD = TmpStrD & dt.Rows(i).Item(j) & ","
                    Next
                    TmpStrD = TmpStrD & "<br>"
                Next
                WebApp2 = TmpStrD
            Catch ex As Exception
                _OutputData(ex.ToString() + vbCrLf)
            Finally
                OleDbCon.Close()
            End Try
        End If

    End Function

    ''' <summary>
    ''' Emits no text; only queues two cookies, which Add_Header sends because WebAppExec ran before
    ''' it.
    ''' </summary>
    Private Function WebApp3() As String

        WebApp3 = ""
        CookieResponse("ck_name1", "こんにちは")
        CookieResponse("ck_name2", "世界のみなさん")
    End Function

    ''' <summary>
    ''' Reads back the two cookies set by WebApp3, HTML-encoded and separated by a line break.
    ''' </summary>
    Private Function WebApp4() As String
        WebApp4 = HttpUtility.HtmlEncode(CookieRequest("ck_name1")) + "<br>" + HttpUtility.HtmlEncode(CookieRequest("ck_name2"))

    End Function

End Class
