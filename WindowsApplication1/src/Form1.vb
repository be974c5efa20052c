Option Strict On
Option Explicit On

Imports UDAserver
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Public Shared Sub Main()
        System.Windows.Forms.Application.Run(New Form1())
    End Sub

    Dim UDA As New UDAserver.UDAs

    Public Sub New()
        MyBase.New()

        'この呼び出しはWindows フォーム デザイナで必要です.
        InitializeComponent()

        'InitializeComponent() の呼び出しの後で初期化を追加してください.

    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Navigation stays off until btnConnect_Click has built the "authors" result that every
        ' move names.
        btnPre.Enabled = False
        btnNext.Enabled = False
        btnFirst.Enabled = False
        btnLast.Enabled = False
        'Page Sizeの設定

        UDA.PageSize = 4


    End Sub

    Private Sub btnConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConnect.Click

        ' btnConnect stays disabled after a click, and Form1_Closing reads that as the sign that
        ' Connect was clicked, so re-enabling it would skip the release on close.
        btnConnect.Enabled = False
        'データベースへの接続
        Dim ConStr As String
        ConStr = System.Configuration.ConfigurationManager.ConnectionStrings("pubs").ConnectionString
        'データベースオープン
        UDA.Open(ConStr)

        'DataTableの作成
        UDA.GetResultSet("authors", "SELECT au_id,au_fname,au_lname FROM authors")

        'データの表示
        DataGrid1.DataSource = UDA.DataTables("authors")


        btnPre.Enabled = True
        btnNext.Enabled = True
        btnFirst.Enabled = True
        btnLast.Enabled = True

    End Sub

    Private Sub btnPre_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPre.Click
        '一つ前へ
        UDA.MovePrevious("authors")
        ' The end check follows the move, so it reflects the position just reached.
        If UDA.BOF("authors") Then
            MsgBox("最初のレコードです")
        End If
    End Sub

    Private Sub btnNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNext.Click
        '次へ
        UDA.MoveNext("authors")
        If UDA.EOF("authors") Then
            MsgBox("最後のレコードです")
        End If
    End Sub


    Private Sub btnFirst_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFirst.Click
        '最初のインデックスへ
        UDA.MoveFirst("authors")
    End Sub

    Private Sub btnLast_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLast.Click
        '最後のインデックスへ
        UDA.MoveLast("authors")
    End Sub

    Private Sub Form1_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        'データベースからの切断

        If btnConnect.Enabled = False Then

            ' The results are released while the connection is still open; Close comes last.
            ' A failed Connect may have left no result or no connection.
            If Not IsNothing(UDA.DataSet) Then UDA.ReleaseResult("authors")
            UDA.ReleaseAllResult()
            If Not IsNothing(UDA.DBConnection) Then UDA.Close()
        End If
    End Sub

End Class
