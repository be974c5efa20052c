' Lets the user browse, update and delete author id and name rows through a UDAs object, showing
' them in three text boxes. The navigation and edit buttons start disabled and are enabled only
' after Connect opens the "pubs" connection, fills the "authors" result and binds the boxes to it.
' Every later call names that same "authors" result, and closing the form releases it and the
' connection.
Imports UDAserver

Public Class Form1
    Private UDA As New UDAs

    Public Sub New()
        MyBase.New()

        'この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        btnPre.Enabled = False
        btnNext.Enabled = False
        btnUPD.Enabled = False
        btnDEL.Enabled = False
    End Sub

    Private Sub btnConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConnect.Click
        ' Disabled first and never re-enabled, so Connect runs only once; adding a second Text
        ' binding to the same box would throw.
        btnConnect.Enabled = False

        Dim ConStr As String
        ConStr = System.Configuration.ConfigurationManager.ConnectionStrings("pubs").ConnectionString
        UDA.Open(ConStr)

        UDA.GetResultSet("authors", "SELECT au_id,au_fname,au_lname FROM authors")

        ' "authors.au_id" is the table name followed by the column, so the table name must match
        ' the name passed to GetResultSet.
        txtAuid.DataBindings.Add(New Binding("Text", UDA.DataSet, "authors.au_id"))
        txtFname.DataBindings.Add(New Binding("Text", UDA.DataSet, "authors.au_fname"))
        txtLname.DataBindings.Add(New Binding("Text", UDA.DataSet, "authors.au_lname"))

        btnPre.Enabled = True
        btnNext.Enabled = True
        btnUPD.Enabled = True
        btnDEL.Enabled = True

    End Sub

    Private Sub btnPre_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPre.Click
        UDA.MovePrevious("authors")
        ' BOF is tested after MovePrevious, so the message reflects the position that move
        ' produced.
        If UDA.BOF("authors") = True Then _
            MsgBox("最初のレコードです")
    End Sub

    Private Sub btnNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNext.Click
        UDA.MoveNext("authors")
        If UDA.EOF("authors") = True Then _
           MsgBox("最後のレコードです")
    End Sub

    Private Sub btnUPD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUPD.Click
        UDA.Update("authors")
        ' Shows whatever command text Update left in UDA.Command.
        MsgBox(UDA.Command.CommandText & vbCrLf & "上記のTransact-SQLが実行されました。")
    End Sub

    Private Sub btnDEL_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDEL.Click
        UDA.Delete("authors")
        MsgBox(UDA.Command.CommandText & vbCrLf & "上記のTransact-SQLが実行されました。")
    End Sub

    Private Sub Form1_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        ' Connect stays disabled once clicked, so this marks that Connect was clicked; a failed
        ' Connect may have left no result or no connection to release.
        If btnConnect.Enabled = False Then
            ' The named result is released before all results, and the connection is closed last.
            If Not IsNothing(UDA.DataSet) Then UDA.ReleaseResult("authors")
            UDA.ReleaseAllResult()
            If Not IsNothing(UDA.DBConnection) Then UDA.Close()
        End If
    End Sub


End Class
