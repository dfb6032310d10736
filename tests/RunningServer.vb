''' <summary>
''' The program's window on a UI thread of its own, started with the settings given
''' as its user types them, and HTTP spoken to it over a TcpClient.
''' </summary>
Public Class RunningServer
    Implements IDisposable

    ''' <summary>
    ''' Shared by every instance and raised with Interlocked.Increment before use, so the first
    ''' server listens on 18081, the next on 18082, and no two servers in one test run share a port.
    ''' </summary>
    Private Shared NextPort As Integer = 18080
    Public Shared ReadOnly SJIS As Encoding = Encoding.GetEncoding("shift_jis")
    Public ReadOnly Form As Form1
    Public ReadOnly Port As Integer

    ''' <summary>
    ''' The settings are strings because they are typed into the window's text boxes as a user would
    ''' type them.
    ''' </summary>
    Sub New(Optional threads As String = "3", Optional idle As String = "60", Optional interval As String = "120")
        Dim shown As New ManualResetEvent(False)
        Dim window As Form1 = Nothing
        Dim uiThread As New Thread(Sub()
                                       window = New Form1()
                                       ' Waiting for Shown means the window's handle exists and
                                       ' its message loop is running, which Form.Invoke needs
                                       ' before the settings can be entered.
                                       AddHandler window.Shown, Sub() shown.Set()
                                       System.Windows.Forms.Application.Run(window)
                                   End Sub)
        uiThread.SetApartmentState(ApartmentState.STA)
        ' A background thread does not keep the test process alive if a window is never closed.
        uiThread.IsBackground = True
        uiThread.Start()
        Assert.True(shown.WaitOne(30000), "the window did not show")
        Form = window
        Port = Interlocked.Increment(NextPort)
        UI(Function()
               Form.txtPort.Text = CStr(Port)
               Form.txtThread.Text = threads
               Form.txtTime.Text = idle
               Form.txtInterval.Text = interval
               Form.btnStart.PerformClick()
               Return Nothing
           End Function)
        ' Polls the machine's active TCP listeners for up to 10 seconds, so Connect is not refused
        ' while the server is still starting.
        Assert.True(SpinWait.SpinUntil(Function() Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties().
                                            GetActiveTcpListeners().Any(Function(listener) listener.Port = Port), 10000), "the server does not listen")
    End Sub

    ''' <summary>Runs fn on the window's thread.</summary>
    Public Function UI(fn As Func(Of Object)) As Object
        ' Invoke blocks until fn has run on the window's thread and hands its result back;
        ' controls are read and changed only through this.
        Return Form.Invoke(fn)
    End Function

    ''' <summary>The folder the server serves: that of WEBServer.exe.</summary>
    Public Function Folder() As String
        Return Form.GetPathName()
    End Function

    Public Function Connect() As TcpClient
        Dim client As New TcpClient(Net.Dns.GetHostName(), Port)
        ' With a 10 second read timeout, a server that never answers or never closes makes Read
        ' throw an IOException instead of hanging the test.
        client.GetStream().ReadTimeout = 10000
        Return client
    End Function

    ''' <summary>Sends the request and reads the answer until the server closes the connection.</summary>
    Public Function SendBytes(request As String) As Byte()
        Using client = Connect(), received As New MemoryStream()
            Dim data = SJIS.GetBytes(request)
            client.GetStream().Write(data, 0, data.Length)
            Dim buffer(4095) As Byte
            ' Read returns 0 only when the server closes the connection, so the request must make
            ' the server close, or the timeout ends the wait with an exception.
            Dim n = client.GetStream().Read(buffer, 0, buffer.Length)
            Do While n > 0
                received.Write(buffer, 0, n)
                n = client.GetStream().Read(buffer, 0, buffer.Length)
            Loop
            Return received.ToArray()
        End Using
    End Function

    Public Function Send(request As String) As String
        Return SJIS.GetString(SendBytes(request))
    End Function

    ''' <summary>What follows the headers of an answer.</summary>
    Public Shared Function Body(answer As String) As String
        ' The body starts 4 characters after the first blank line; with no blank line IndexOf
        ' gives -1, and the result starts at index 3.
        Return answer.Substring(answer.IndexOf(vbCrLf & vbCrLf) + 4)
    End Function

    Public Function [Get](path As String, Optional headers As String = "") As String
        ' The path is given without its leading slash; each extra header must end with CRLF, and
        ' Connection: close lets SendBytes see the end of the answer.
        Return Send("GET /" & path & " HTTP/1.1" & vbCrLf & "Host: localhost" & vbCrLf & headers & "Connection: close" & vbCrLf & vbCrLf)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing the window ends Application.Run on the UI thread; the IsDisposed check lets
        ' Dispose run again after a test has already closed the window.
        If Not Form.IsDisposed Then UI(Function()
                                          Form.Close()
                                          Return Nothing
                                      End Function)
    End Sub
End Class
