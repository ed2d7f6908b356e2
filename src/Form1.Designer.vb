<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.PictureBox2 = New System.Windows.Forms.PictureBox()
        Me.ButtonIEopen = New System.Windows.Forms.Button()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.TextBoxVideoSec = New System.Windows.Forms.TextBox()
        Me.TextBoxLog = New System.Windows.Forms.TextBox()
        Me.TextBoxIEplayer_title = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.TextBoxIEplayer_jigyousha = New System.Windows.Forms.TextBox()
        Me.TextBoxIEplayer_jknum = New System.Windows.Forms.TextBox()
        Me.TextBoxIEplayer_duration = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.TextBoxIEplayer_stime = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.TextBoxStartURL = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.CheckBoxStartURL = New System.Windows.Forms.CheckBox()
        Me.TextBoxTopAlive = New System.Windows.Forms.TextBox()
        Me.LabelJKwarning = New System.Windows.Forms.Label()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.CheckBoxProxy = New System.Windows.Forms.CheckBox()
        Me.ButtonProxyON = New System.Windows.Forms.Button()
        Me.ButtonProxyOFF = New System.Windows.Forms.Button()
        Me.LabelProxy = New System.Windows.Forms.Label()
        Me.LabelNicoStatus = New System.Windows.Forms.Label()
        Me.LabelReadNumbers = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.TextBoxPlayerIP = New System.Windows.Forms.TextBox()
        Me.LabelPlayerIP = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.TextBoxArecX6IP = New System.Windows.Forms.TextBox()
        Me.LabelCbar = New System.Windows.Forms.Label()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'PictureBox1
        '
        Me.PictureBox1.BackColor = System.Drawing.SystemColors.ActiveCaptionText
        Me.PictureBox1.Location = New System.Drawing.Point(569, 6)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(403, 33)
        Me.PictureBox1.TabIndex = 0
        Me.PictureBox1.TabStop = False
        '
        'PictureBox2
        '
        Me.PictureBox2.Location = New System.Drawing.Point(569, -267)
        Me.PictureBox2.Name = "PictureBox2"
        Me.PictureBox2.Size = New System.Drawing.Size(613, 955)
        Me.PictureBox2.TabIndex = 1
        Me.PictureBox2.TabStop = False
        '
        'ButtonIEopen
        '
        Me.ButtonIEopen.Enabled = False
        Me.ButtonIEopen.Location = New System.Drawing.Point(500, 118)
        Me.ButtonIEopen.Name = "ButtonIEopen"
        Me.ButtonIEopen.Size = New System.Drawing.Size(44, 23)
        Me.ButtonIEopen.TabIndex = 2
        Me.ButtonIEopen.Text = "起動"
        Me.ButtonIEopen.UseVisualStyleBackColor = True
        '
        'Timer1
        '
        Me.Timer1.Interval = 300
        '
        'TextBoxVideoSec
        '
        Me.TextBoxVideoSec.BackColor = System.Drawing.SystemColors.Control
        Me.TextBoxVideoSec.Location = New System.Drawing.Point(348, 35)
        Me.TextBoxVideoSec.Name = "TextBoxVideoSec"
        Me.TextBoxVideoSec.ReadOnly = True
        Me.TextBoxVideoSec.Size = New System.Drawing.Size(37, 19)
        Me.TextBoxVideoSec.TabIndex = 3
        Me.TextBoxVideoSec.TabStop = False
        Me.TextBoxVideoSec.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'TextBoxLog
        '
        Me.TextBoxLog.Location = New System.Drawing.Point(0, 205)
        Me.TextBoxLog.Multiline = True
        Me.TextBoxLog.Name = "TextBoxLog"
        Me.TextBoxLog.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TextBoxLog.Size = New System.Drawing.Size(554, 158)
        Me.TextBoxLog.TabIndex = 4
        '
        'TextBoxIEplayer_title
        '
        Me.TextBoxIEplayer_title.BackColor = System.Drawing.SystemColors.Control
        Me.TextBoxIEplayer_title.Location = New System.Drawing.Point(79, 35)
        Me.TextBoxIEplayer_title.Name = "TextBoxIEplayer_title"
        Me.TextBoxIEplayer_title.ReadOnly = True
        Me.TextBoxIEplayer_title.Size = New System.Drawing.Size(263, 19)
        Me.TextBoxIEplayer_title.TabIndex = 5
        Me.TextBoxIEplayer_title.TabStop = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(5, 38)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(53, 12)
        Me.Label1.TabIndex = 6
        Me.Label1.Text = "プレーヤー"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(5, 59)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(41, 12)
        Me.Label2.TabIndex = 8
        Me.Label2.Text = "事業者"
        '
        'TextBoxIEplayer_jigyousha
        '
        Me.TextBoxIEplayer_jigyousha.BackColor = System.Drawing.SystemColors.Control
        Me.TextBoxIEplayer_jigyousha.Location = New System.Drawing.Point(79, 56)
        Me.TextBoxIEplayer_jigyousha.Name = "TextBoxIEplayer_jigyousha"
        Me.TextBoxIEplayer_jigyousha.ReadOnly = True
        Me.TextBoxIEplayer_jigyousha.Size = New System.Drawing.Size(171, 19)
        Me.TextBoxIEplayer_jigyousha.TabIndex = 7
        Me.TextBoxIEplayer_jigyousha.TabStop = False
        '
        'TextBoxIEplayer_jknum
        '
        Me.TextBoxIEplayer_jknum.BackColor = System.Drawing.SystemColors.Control
        Me.TextBoxIEplayer_jknum.Location = New System.Drawing.Point(256, 56)
        Me.TextBoxIEplayer_jknum.Name = "TextBoxIEplayer_jknum"
        Me.TextBoxIEplayer_jknum.ReadOnly = True
        Me.TextBoxIEplayer_jknum.Size = New System.Drawing.Size(51, 19)
        Me.TextBoxIEplayer_jknum.TabIndex = 9
        Me.TextBoxIEplayer_jknum.TabStop = False
        '
        'TextBoxIEplayer_duration
        '
        Me.TextBoxIEplayer_duration.BackColor = System.Drawing.SystemColors.Control
        Me.TextBoxIEplayer_duration.Location = New System.Drawing.Point(256, 77)
        Me.TextBoxIEplayer_duration.Name = "TextBoxIEplayer_duration"
        Me.TextBoxIEplayer_duration.ReadOnly = True
        Me.TextBoxIEplayer_duration.Size = New System.Drawing.Size(51, 19)
        Me.TextBoxIEplayer_duration.TabIndex = 12
        Me.TextBoxIEplayer_duration.TabStop = False
        Me.TextBoxIEplayer_duration.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(5, 80)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(53, 12)
        Me.Label3.TabIndex = 11
        Me.Label3.Text = "放送日時"
        '
        'TextBoxIEplayer_stime
        '
        Me.TextBoxIEplayer_stime.BackColor = System.Drawing.SystemColors.Control
        Me.TextBoxIEplayer_stime.Location = New System.Drawing.Point(79, 77)
        Me.TextBoxIEplayer_stime.Name = "TextBoxIEplayer_stime"
        Me.TextBoxIEplayer_stime.ReadOnly = True
        Me.TextBoxIEplayer_stime.Size = New System.Drawing.Size(171, 19)
        Me.TextBoxIEplayer_stime.TabIndex = 10
        Me.TextBoxIEplayer_stime.TabStop = False
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(309, 80)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(17, 12)
        Me.Label4.TabIndex = 13
        Me.Label4.Text = "秒"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(387, 38)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(17, 12)
        Me.Label5.TabIndex = 14
        Me.Label5.Text = "秒"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(5, 123)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(68, 12)
        Me.Label6.TabIndex = 16
        Me.Label6.Text = "ArecX6 URL"
        '
        'TextBoxStartURL
        '
        Me.TextBoxStartURL.Location = New System.Drawing.Point(79, 120)
        Me.TextBoxStartURL.Name = "TextBoxStartURL"
        Me.TextBoxStartURL.Size = New System.Drawing.Size(415, 19)
        Me.TextBoxStartURL.TabIndex = 15
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(5, 10)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(59, 12)
        Me.Label7.TabIndex = 17
        Me.Label7.Text = "トップページ"
        '
        'CheckBoxStartURL
        '
        Me.CheckBoxStartURL.AutoSize = True
        Me.CheckBoxStartURL.Location = New System.Drawing.Point(7, 165)
        Me.CheckBoxStartURL.Name = "CheckBoxStartURL"
        Me.CheckBoxStartURL.Size = New System.Drawing.Size(537, 16)
        Me.CheckBoxStartURL.TabIndex = 18
        Me.CheckBoxStartURL.Text = "起動時にArecX6ページを表示し最小化状態で起動する　（ページが閉じられたきは本プログラムも終了しま" &
    "す）"
        Me.CheckBoxStartURL.UseVisualStyleBackColor = True
        '
        'TextBoxTopAlive
        '
        Me.TextBoxTopAlive.BackColor = System.Drawing.SystemColors.Control
        Me.TextBoxTopAlive.Location = New System.Drawing.Point(79, 7)
        Me.TextBoxTopAlive.Name = "TextBoxTopAlive"
        Me.TextBoxTopAlive.ReadOnly = True
        Me.TextBoxTopAlive.Size = New System.Drawing.Size(77, 19)
        Me.TextBoxTopAlive.TabIndex = 19
        Me.TextBoxTopAlive.TabStop = False
        '
        'LabelJKwarning
        '
        Me.LabelJKwarning.AutoSize = True
        Me.LabelJKwarning.ForeColor = System.Drawing.Color.Red
        Me.LabelJKwarning.Location = New System.Drawing.Point(309, 59)
        Me.LabelJKwarning.Name = "LabelJKwarning"
        Me.LabelJKwarning.Size = New System.Drawing.Size(238, 12)
        Me.LabelJKwarning.TabIndex = 20
        Me.LabelJKwarning.Text = "要: ch_sid.txt内事業者名をArecX6のものに修正"
        Me.LabelJKwarning.Visible = False
        '
        'Button1
        '
        Me.Button1.Enabled = False
        Me.Button1.Location = New System.Drawing.Point(500, 33)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(44, 23)
        Me.Button1.TabIndex = 21
        Me.Button1.Text = "JSON"
        Me.Button1.UseVisualStyleBackColor = True
        Me.Button1.Visible = False
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(450, 33)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(44, 23)
        Me.Button2.TabIndex = 22
        Me.Button2.Text = "状態"
        Me.Button2.UseVisualStyleBackColor = True
        Me.Button2.Visible = False
        '
        'CheckBoxProxy
        '
        Me.CheckBoxProxy.AutoSize = True
        Me.CheckBoxProxy.Location = New System.Drawing.Point(7, 182)
        Me.CheckBoxProxy.Name = "CheckBoxProxy"
        Me.CheckBoxProxy.Size = New System.Drawing.Size(316, 16)
        Me.CheckBoxProxy.TabIndex = 23
        Me.CheckBoxProxy.Text = "起動時にプロキシ(127.0.0.1:8118) ON　終了時にプロキシOFF"
        Me.CheckBoxProxy.UseVisualStyleBackColor = True
        '
        'ButtonProxyON
        '
        Me.ButtonProxyON.Location = New System.Drawing.Point(326, 180)
        Me.ButtonProxyON.Name = "ButtonProxyON"
        Me.ButtonProxyON.Size = New System.Drawing.Size(37, 19)
        Me.ButtonProxyON.TabIndex = 24
        Me.ButtonProxyON.Text = "ON"
        Me.ButtonProxyON.UseVisualStyleBackColor = True
        '
        'ButtonProxyOFF
        '
        Me.ButtonProxyOFF.Location = New System.Drawing.Point(366, 180)
        Me.ButtonProxyOFF.Name = "ButtonProxyOFF"
        Me.ButtonProxyOFF.Size = New System.Drawing.Size(37, 19)
        Me.ButtonProxyOFF.TabIndex = 25
        Me.ButtonProxyOFF.Text = "OFF"
        Me.ButtonProxyOFF.UseVisualStyleBackColor = True
        '
        'LabelProxy
        '
        Me.LabelProxy.AutoSize = True
        Me.LabelProxy.Location = New System.Drawing.Point(409, 183)
        Me.LabelProxy.Name = "LabelProxy"
        Me.LabelProxy.Size = New System.Drawing.Size(29, 12)
        Me.LabelProxy.TabIndex = 26
        Me.LabelProxy.Text = "状態"
        '
        'LabelNicoStatus
        '
        Me.LabelNicoStatus.Location = New System.Drawing.Point(348, 80)
        Me.LabelNicoStatus.Name = "LabelNicoStatus"
        Me.LabelNicoStatus.Size = New System.Drawing.Size(177, 12)
        Me.LabelNicoStatus.TabIndex = 27
        Me.LabelNicoStatus.Text = "　"
        Me.LabelNicoStatus.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'LabelReadNumbers
        '
        Me.LabelReadNumbers.AutoSize = True
        Me.LabelReadNumbers.Font = New System.Drawing.Font("MS UI Gothic", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.LabelReadNumbers.Location = New System.Drawing.Point(410, 38)
        Me.LabelReadNumbers.Name = "LabelReadNumbers"
        Me.LabelReadNumbers.Size = New System.Drawing.Size(13, 12)
        Me.LabelReadNumbers.TabIndex = 28
        Me.LabelReadNumbers.Text = "　"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(199, 144)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(51, 12)
        Me.Label8.TabIndex = 31
        Me.Label8.Text = "Player IP"
        '
        'TextBoxPlayerIP
        '
        Me.TextBoxPlayerIP.Enabled = False
        Me.TextBoxPlayerIP.Location = New System.Drawing.Point(253, 141)
        Me.TextBoxPlayerIP.Name = "TextBoxPlayerIP"
        Me.TextBoxPlayerIP.Size = New System.Drawing.Size(174, 19)
        Me.TextBoxPlayerIP.TabIndex = 30
        '
        'LabelPlayerIP
        '
        Me.LabelPlayerIP.AutoSize = True
        Me.LabelPlayerIP.Location = New System.Drawing.Point(433, 144)
        Me.LabelPlayerIP.Name = "LabelPlayerIP"
        Me.LabelPlayerIP.Size = New System.Drawing.Size(113, 12)
        Me.LabelPlayerIP.TabIndex = 32
        Me.LabelPlayerIP.Text = ", 区切りで複数指定可"
        Me.LabelPlayerIP.Visible = False
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(5, 144)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(56, 12)
        Me.Label10.TabIndex = 33
        Me.Label10.Text = "ArecX6 IP"
        '
        'TextBoxArecX6IP
        '
        Me.TextBoxArecX6IP.BackColor = System.Drawing.SystemColors.Control
        Me.TextBoxArecX6IP.Location = New System.Drawing.Point(79, 141)
        Me.TextBoxArecX6IP.Name = "TextBoxArecX6IP"
        Me.TextBoxArecX6IP.ReadOnly = True
        Me.TextBoxArecX6IP.Size = New System.Drawing.Size(99, 19)
        Me.TextBoxArecX6IP.TabIndex = 34
        Me.TextBoxArecX6IP.TabStop = False
        '
        'LabelCbar
        '
        Me.LabelCbar.Location = New System.Drawing.Point(348, 103)
        Me.LabelCbar.Name = "LabelCbar"
        Me.LabelCbar.Size = New System.Drawing.Size(177, 12)
        Me.LabelCbar.TabIndex = 35
        Me.LabelCbar.Text = "　"
        Me.LabelCbar.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(553, 361)
        Me.Controls.Add(Me.LabelCbar)
        Me.Controls.Add(Me.TextBoxArecX6IP)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.TextBoxPlayerIP)
        Me.Controls.Add(Me.LabelPlayerIP)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.LabelReadNumbers)
        Me.Controls.Add(Me.LabelProxy)
        Me.Controls.Add(Me.ButtonProxyOFF)
        Me.Controls.Add(Me.ButtonProxyON)
        Me.Controls.Add(Me.CheckBoxProxy)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.LabelJKwarning)
        Me.Controls.Add(Me.TextBoxTopAlive)
        Me.Controls.Add(Me.CheckBoxStartURL)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.TextBoxStartURL)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.TextBoxIEplayer_duration)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.TextBoxIEplayer_stime)
        Me.Controls.Add(Me.TextBoxIEplayer_jknum)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.TextBoxIEplayer_jigyousha)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.TextBoxIEplayer_title)
        Me.Controls.Add(Me.TextBoxVideoSec)
        Me.Controls.Add(Me.ButtonIEopen)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.LabelNicoStatus)
        Me.Controls.Add(Me.TextBoxLog)
        Me.Controls.Add(Me.PictureBox2)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximumSize = New System.Drawing.Size(569, 400)
        Me.Name = "Form1"
        Me.Text = "Nico2AreX"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents PictureBox2 As PictureBox
    Friend WithEvents ButtonIEopen As Button
    Friend WithEvents Timer1 As Timer
    Friend WithEvents TextBoxVideoSec As TextBox
    Friend WithEvents TextBoxLog As TextBox
    Friend WithEvents TextBoxIEplayer_title As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents TextBoxIEplayer_jigyousha As TextBox
    Friend WithEvents TextBoxIEplayer_jknum As TextBox
    Friend WithEvents TextBoxIEplayer_duration As TextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents TextBoxIEplayer_stime As TextBox
    Friend WithEvents Label4 As Label
    Friend WithEvents Label5 As Label
    Friend WithEvents Label6 As Label
    Friend WithEvents TextBoxStartURL As TextBox
    Friend WithEvents Label7 As Label
    Friend WithEvents CheckBoxStartURL As CheckBox
    Friend WithEvents TextBoxTopAlive As TextBox
    Friend WithEvents LabelJKwarning As Label
    Friend WithEvents Button1 As Button
    Friend WithEvents Button2 As Button
    Friend WithEvents CheckBoxProxy As CheckBox
    Friend WithEvents ButtonProxyON As Button
    Friend WithEvents ButtonProxyOFF As Button
    Friend WithEvents LabelProxy As Label
    Friend WithEvents LabelNicoStatus As Label
    Friend WithEvents LabelReadNumbers As Label
    Friend WithEvents Label8 As Label
    Friend WithEvents TextBoxPlayerIP As TextBox
    Friend WithEvents LabelPlayerIP As Label
    Friend WithEvents Label10 As Label
    Friend WithEvents TextBoxArecX6IP As TextBox
    Friend WithEvents LabelCbar As Label
End Class
