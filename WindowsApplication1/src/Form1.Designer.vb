Partial Class Form1
    Inherits System.Windows.Forms.Form

#Region " Windows フォーム デザイナで生成されたコード "

    Friend WithEvents btnLast As System.Windows.Forms.Button
    Friend WithEvents btnFirst As System.Windows.Forms.Button
    Friend WithEvents DataGrid1 As System.Windows.Forms.DataGrid
    Friend WithEvents btnPre As System.Windows.Forms.Button
    Friend WithEvents btnNext As System.Windows.Forms.Button
    Friend WithEvents btnConnect As System.Windows.Forms.Button

    'Windows フォーム デザイナで必要です.
    Private components As System.ComponentModel.Container

    'Form はコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'メモ: 以下のプロシージャは Windows フォーム デザイナで必要です.
    'Windows フォーム デザイナを使用して変更できます.  
    'コード エディタを使って変更しないでください.
    Private Sub InitializeComponent()
        Me.btnPre = New System.Windows.Forms.Button
        Me.btnNext = New System.Windows.Forms.Button
        Me.btnConnect = New System.Windows.Forms.Button
        Me.DataGrid1 = New System.Windows.Forms.DataGrid
        Me.btnFirst = New System.Windows.Forms.Button
        Me.btnLast = New System.Windows.Forms.Button
        CType(Me.DataGrid1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnPre
        '
        Me.btnPre.Location = New System.Drawing.Point(48, 16)
        Me.btnPre.Name = "btnPre"
        Me.btnPre.Size = New System.Drawing.Size(40, 24)
        Me.btnPre.TabIndex = 3
        Me.btnPre.Text = "前へ"
        '
        'btnNext
        '
        Me.btnNext.Location = New System.Drawing.Point(88, 16)
        Me.btnNext.Name = "btnNext"
        Me.btnNext.Size = New System.Drawing.Size(40, 24)
        Me.btnNext.TabIndex = 4
        Me.btnNext.Text = "次へ"
        '
        'btnConnect
        '
        Me.btnConnect.Location = New System.Drawing.Point(192, 16)
        Me.btnConnect.Name = "btnConnect"
        Me.btnConnect.Size = New System.Drawing.Size(64, 24)
        Me.btnConnect.TabIndex = 10
        Me.btnConnect.Text = "接続"
        '
        'DataGrid1
        '
        Me.DataGrid1.DataMember = ""
        Me.DataGrid1.HeaderForeColor = System.Drawing.SystemColors.ControlText
        Me.DataGrid1.Location = New System.Drawing.Point(8, 56)
        Me.DataGrid1.Name = "DataGrid1"
        Me.DataGrid1.Size = New System.Drawing.Size(248, 152)
        Me.DataGrid1.TabIndex = 11
        '
        'btnFirst
        '
        Me.btnFirst.Location = New System.Drawing.Point(8, 16)
        Me.btnFirst.Name = "btnFirst"
        Me.btnFirst.Size = New System.Drawing.Size(40, 24)
        Me.btnFirst.TabIndex = 12
        Me.btnFirst.Text = "先頭"
        '
        'btnLast
        '
        Me.btnLast.Location = New System.Drawing.Point(128, 16)
        Me.btnLast.Name = "btnLast"
        Me.btnLast.Size = New System.Drawing.Size(40, 24)
        Me.btnLast.TabIndex = 13
        Me.btnLast.Text = "最後"
        '
        'Form1
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 12)
        Me.ClientSize = New System.Drawing.Size(264, 213)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.btnLast, Me.btnFirst, Me.DataGrid1, Me.btnConnect, Me.btnNext, Me.btnPre})
        Me.Name = "Form1"
        Me.Text = "Form1"
        CType(Me.DataGrid1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class
