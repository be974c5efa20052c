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

    ' Windows フォーム デザイナで必要です。
    Private components As System.ComponentModel.IContainer

    ' メモ: 以下のプロシージャは Windows フォーム デザイナで必要です。
    ' Windows フォーム デザイナを使用して変更できます。
    ' コード エディタを使って変更しないでください。
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents btnPre As System.Windows.Forms.Button
    Friend WithEvents btnNext As System.Windows.Forms.Button
    Friend WithEvents btnConnect As System.Windows.Forms.Button
    Friend WithEvents txtFname As System.Windows.Forms.TextBox
    Friend WithEvents txtAuid As System.Windows.Forms.TextBox
    Friend WithEvents txtLname As System.Windows.Forms.TextBox
    Friend WithEvents btnUPD As System.Windows.Forms.Button
    Friend WithEvents btnDEL As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.txtAuid = New System.Windows.Forms.TextBox
        Me.txtFname = New System.Windows.Forms.TextBox
        Me.txtLname = New System.Windows.Forms.TextBox
        Me.btnPre = New System.Windows.Forms.Button
        Me.btnNext = New System.Windows.Forms.Button
        Me.btnUPD = New System.Windows.Forms.Button
        Me.btnDEL = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.btnConnect = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'txtAuid
        '
        Me.txtAuid.Location = New System.Drawing.Point(64, 48)
        Me.txtAuid.Name = "txtAuid"
        Me.txtAuid.Size = New System.Drawing.Size(112, 19)
        Me.txtAuid.TabIndex = 0
        Me.txtAuid.Text = ""
        '
        'txtFname
        '
        Me.txtFname.Location = New System.Drawing.Point(64, 72)
        Me.txtFname.Name = "txtFname"
        Me.txtFname.Size = New System.Drawing.Size(112, 19)
        Me.txtFname.TabIndex = 1
        Me.txtFname.Text = ""
        '
        'txtLname
        '
        Me.txtLname.Location = New System.Drawing.Point(64, 96)
        Me.txtLname.Name = "txtLname"
        Me.txtLname.Size = New System.Drawing.Size(112, 19)
        Me.txtLname.TabIndex = 2
        Me.txtLname.Text = ""
        '
        'btnPre
        '
        Me.btnPre.Location = New System.Drawing.Point(64, 16)
        Me.btnPre.Name = "btnPre"
        Me.btnPre.Size = New System.Drawing.Size(56, 24)
        Me.btnPre.TabIndex = 3
        Me.btnPre.Text = "前へ"
        '
        'btnNext
        '
        Me.btnNext.Location = New System.Drawing.Point(120, 16)
        Me.btnNext.Name = "btnNext"
        Me.btnNext.Size = New System.Drawing.Size(56, 24)
        Me.btnNext.TabIndex = 4
        Me.btnNext.Text = "次へ"
        '
        'btnUPD
        '
        Me.btnUPD.Location = New System.Drawing.Point(184, 128)
        Me.btnUPD.Name = "btnUPD"
        Me.btnUPD.Size = New System.Drawing.Size(64, 24)
        Me.btnUPD.TabIndex = 5
        Me.btnUPD.Text = "UPDATE"
        '
        'btnDEL
        '
        Me.btnDEL.Location = New System.Drawing.Point(184, 152)
        Me.btnDEL.Name = "btnDEL"
        Me.btnDEL.Size = New System.Drawing.Size(64, 24)
        Me.btnDEL.TabIndex = 6
        Me.btnDEL.Text = "DELETE"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(8, 56)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(32, 23)
        Me.Label1.TabIndex = 7
        Me.Label1.Text = "au_id"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(8, 80)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(56, 24)
        Me.Label2.TabIndex = 8
        Me.Label2.Text = "au_fname"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(8, 104)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(56, 24)
        Me.Label3.TabIndex = 9
        Me.Label3.Text = "au_lname"
        '
        'btnConnect
        '
        Me.btnConnect.Location = New System.Drawing.Point(184, 16)
        Me.btnConnect.Name = "btnConnect"
        Me.btnConnect.Size = New System.Drawing.Size(64, 24)
        Me.btnConnect.TabIndex = 10
        Me.btnConnect.Text = "接続"
        '
        'Form1
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 12)
        Me.ClientSize = New System.Drawing.Size(264, 189)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.btnConnect, Me.btnDEL, Me.btnUPD, Me.btnNext, Me.btnPre, Me.txtLname, Me.txtFname, Me.txtAuid, Me.Label2, Me.Label1, Me.Label3})
        Me.Name = "Form1"
        Me.Text = "Form1"
        Me.ResumeLayout(False)

    End Sub

End Class
