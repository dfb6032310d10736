Partial Class Form1
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Windows フォーム デザイナで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナで必要です。
    'Windows フォーム デザイナを使用して変更できます。
    'コード エディタを使って変更しないでください。
    Friend WithEvents LinkLabel1 As System.Windows.Forms.LinkLabel
    Friend WithEvents LabelS As System.Windows.Forms.Label
    Friend WithEvents txtList As System.Windows.Forms.TextBox
    Friend WithEvents btnStart As System.Windows.Forms.Button
    Friend WithEvents txtThread As System.Windows.Forms.TextBox
    Friend WithEvents txtPort As System.Windows.Forms.TextBox
    Friend WithEvents label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtInterval As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents LinkLabel2 As System.Windows.Forms.LinkLabel
    Friend WithEvents txtTime As System.Windows.Forms.TextBox
    Friend WithEvents btnClear As System.Windows.Forms.Button
    Friend WithEvents Timer1 As System.Windows.Forms.Timer

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.btnStart = New System.Windows.Forms.Button
        Me.LabelS = New System.Windows.Forms.Label
        Me.txtThread = New System.Windows.Forms.TextBox
        Me.txtList = New System.Windows.Forms.TextBox
        Me.txtPort = New System.Windows.Forms.TextBox
        Me.label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.txtInterval = New System.Windows.Forms.TextBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.txtTime = New System.Windows.Forms.TextBox
        Me.btnClear = New System.Windows.Forms.Button
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.LinkLabel2 = New System.Windows.Forms.LinkLabel
        Me.LinkLabel1 = New System.Windows.Forms.LinkLabel
        Me.SuspendLayout()
        '
        'btnStart
        '
        Me.btnStart.Name = "btnStart"
        Me.btnStart.Size = New System.Drawing.Size(64, 23)
        Me.btnStart.TabIndex = 0
        Me.btnStart.Text = "Start"
        '
        'LabelS
        '
        Me.LabelS.Location = New System.Drawing.Point(168, 8)
        Me.LabelS.Name = "LabelS"
        Me.LabelS.Size = New System.Drawing.Size(56, 16)
        Me.LabelS.TabIndex = 4
        Me.LabelS.Text = "スレッド数"
        '
        'txtThread
        '
        Me.txtThread.Location = New System.Drawing.Point(216, 8)
        Me.txtThread.Name = "txtThread"
        Me.txtThread.Size = New System.Drawing.Size(32, 19)
        Me.txtThread.TabIndex = 3
        Me.txtThread.Text = "3"
        Me.txtThread.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'txtList
        '
        Me.txtList.Location = New System.Drawing.Point(8, 32)
        Me.txtList.Multiline = True
        Me.txtList.Name = "txtList"
        Me.txtList.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtList.Size = New System.Drawing.Size(240, 96)
        Me.txtList.TabIndex = 5
        Me.txtList.Text = ""
        '
        'txtPort
        '
        Me.txtPort.Location = New System.Drawing.Point(128, 8)
        Me.txtPort.Name = "txtPort"
        Me.txtPort.Size = New System.Drawing.Size(40, 19)
        Me.txtPort.TabIndex = 6
        Me.txtPort.Text = "80"
        '
        'label1
        '
        Me.label1.Location = New System.Drawing.Point(72, 8)
        Me.label1.Name = "label1"
        Me.label1.Size = New System.Drawing.Size(64, 16)
        Me.label1.TabIndex = 7
        Me.label1.Text = "ポート番号"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(48, 192)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(120, 16)
        Me.Label2.TabIndex = 16
        Me.Label2.Text = "秒おきに切断を確認"
        '
        'txtInterval
        '
        Me.txtInterval.Location = New System.Drawing.Point(0, 184)
        Me.txtInterval.Name = "txtInterval"
        Me.txtInterval.Size = New System.Drawing.Size(40, 19)
        Me.txtInterval.TabIndex = 14
        Me.txtInterval.Text = "120"
        Me.txtInterval.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(48, 160)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(200, 24)
        Me.Label3.TabIndex = 15
        Me.Label3.Text = "秒以上アクセスがない場合は切断されたとみなす"
        '
        'txtTime
        '
        Me.txtTime.Location = New System.Drawing.Point(0, 160)
        Me.txtTime.Name = "txtTime"
        Me.txtTime.Size = New System.Drawing.Size(40, 19)
        Me.txtTime.TabIndex = 13
        Me.txtTime.Text = "60"
        Me.txtTime.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'btnClear
        '
        Me.btnClear.Location = New System.Drawing.Point(176, 128)
        Me.btnClear.Name = "btnClear"
        Me.btnClear.Size = New System.Drawing.Size(72, 24)
        Me.btnClear.TabIndex = 17
        Me.btnClear.Text = "表示のクリア"
        '
        'Timer1
        '
        Me.Timer1.Interval = 120000
        '
        'LinkLabel2
        '
        Me.LinkLabel2.Location = New System.Drawing.Point(8, 232)
        Me.LinkLabel2.Name = "LinkLabel2"
        Me.LinkLabel2.Size = New System.Drawing.Size(224, 16)
        Me.LinkLabel2.TabIndex = 19
        Me.LinkLabel2.TabStop = True
        Me.LinkLabel2.Text = "サンプル cookie Webアプリケーションの実行"
        '
        'LinkLabel1
        '
        Me.LinkLabel1.Location = New System.Drawing.Point(8, 216)
        Me.LinkLabel1.Name = "LinkLabel1"
        Me.LinkLabel1.Size = New System.Drawing.Size(176, 16)
        Me.LinkLabel1.TabIndex = 18
        Me.LinkLabel1.TabStop = True
        Me.LinkLabel1.Text = "サンプルWebアプリケーションの実行"
        '
        'Form1
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 12)
        Me.ClientSize = New System.Drawing.Size(256, 253)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.LinkLabel2, Me.LinkLabel1, Me.btnClear, Me.Label2, Me.txtInterval, Me.Label3, Me.txtTime, Me.txtPort, Me.label1, Me.txtThread, Me.txtList, Me.LabelS, Me.btnStart})
        Me.MaximizeBox = False
        Me.Name = "Form1"
        Me.Text = "WEBServer"
        Me.ResumeLayout(False)

    End Sub

End Class
