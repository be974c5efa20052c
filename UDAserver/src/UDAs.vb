''' <summary>
''' Pages through the results of server-side T-SQL scroll cursors over one SqlClient connection,
''' loading PageSize rows at a time into a shared DataSet table named after each cursor's table.
''' Open creates the connection and the single command object that every other method reuses by
''' overwriting its CommandText. GetResultSet declares and opens a cursor named TableName_cursor,
''' registers its BOF/EOF flags and loads the first page. The Move methods clear the table,
''' reposition that cursor with FETCH statements and refill it. Afterwards the cursor is usually
''' left on the page's first row, which Update and Delete address through WHERE CURRENT OF.
''' </summary>
Public Class UDAs
    Public Structure BOF_EOF_data
        Public TableName As String
        Public BOF_value As Boolean
        Public EOF_value As Boolean
    End Structure

    ''' <summary>
    ''' Inserted between CURSOR and FOR in the DECLARE statement built by GetResultSet.
    ''' </summary>
    Public CursorType As String = "SCROLL DYNAMIC"
    Public ConnectionString As String
    Public DBConnection As Object
    Public Command As Object
    Public CommandText As String
    Public DataAdapter As Object
    Public DataSet As Object
    ''' <summary>
    ''' Rows per page; every FETCH offset is derived from it, and Update, Delete and DataResults
    ''' refuse to run unless it is 1.
    ''' </summary>
    Public PageSize As Integer = 1
    ''' <summary>
    ''' Reset to PageSize by GetResultSet and lowered by RowOnPageTop when a page comes back short;
    ''' MoveNext and Move step back by it after running past the end.
    ''' </summary>
    Private LastRowCount As Integer
    ''' <summary>
    ''' Starts with one unnamed element at index 0, so registered tables begin at index 1; lookups
    ''' stop at the first matching name, so a table registered twice keeps using its earlier entry.
    ''' </summary>
    Private BOF_EOF(0) As BOF_EOF_data
    ''' <summary>
    ''' Reused for every FETCH with Command as its SelectCommand; each Fill appends the fetched row
    ''' to the named table rather than replacing it.
    ''' </summary>
    Private adpResult As New SqlClient.SqlDataAdapter()

    Public Sub Open()
        'コネクションの確立
        OpenMethod(ConnectionString)
    End Sub

    Public Sub Open(ByVal ConnectionString As String)
        'コネクションの確立
        OpenMethod(ConnectionString)
    End Sub

    ''' <summary>
    ''' The command is created with empty text and bound to the new connection; every later
    ''' statement runs through it.
    ''' </summary>
    Private Sub OpenMethod(ByVal ConnectionString As String)
        Dim myConnection As New SqlClient.SqlConnection(ConnectionString)
        myConnection.Open()
        DBConnection = myConnection
        Dim myCommand As New SqlClient.SqlCommand("", DBConnection)
        Command = myCommand
    End Sub
    ''' <summary>
    ''' sqlparam is the query the cursor reads, and the name TableName &amp; "_cursor" must match
    ''' the one used by every later FETCH, UPDATE, DELETE and CLOSE.
    ''' </summary>
    Public Sub GetResultSet(ByVal TableName As String, ByVal sqlparam As String)
        'ストアドの実行
        Command.CommandText = "DECLARE " & TableName & "_cursor CURSOR " & _
                    CursorType & " FOR " & sqlparam & " GO OPEN " & _
                    TableName & "_cursor"
        Command.ExecuteNonQuery()
        LastRowCount = PageSize

        ' Grows the flag array by one entry per call, keeping earlier tables' flags.
        ReDim Preserve BOF_EOF(UBound(BOF_EOF) + 1)

        BOF_EOF(UBound(BOF_EOF)).TableName = TableName
        BOF_EOF(UBound(BOF_EOF)).BOF_value = False
        BOF_EOF(UBound(BOF_EOF)).EOF_value = False

        ' Replaces the whole DataSet, so tables loaded by earlier calls disappear from it while
        ' their cursors stay open.
        DataSet = New DataSet()
        'データの取得
        GetPage(TableName, PageSize)
        'Pagesize選択の場合でBOFの確認
        RowOnPageTop(TableName)
    End Sub


    ''' <summary>
    ''' Issues loopcount single-row FETCH NEXT statements; a count of zero or less runs nothing. For
    ''' example, with PageSize 10 and one row already loaded, GetPage(TableName, 9) appends the next
    ''' nine rows.
    ''' </summary>
    Private Sub GetPage(ByVal TableName As String, ByVal loopcount As Integer)
        Dim i As Integer
        For i = 1 To loopcount
            'データの読込み
            Command.CommandText = "FETCH NEXT FROM " & TableName & "_cursor"
            adpResult.SelectCommand = Command
            adpResult.Fill(DataSet, TableName)
        Next
    End Sub

    ''' <summary>
    ''' After a page loads, the cursor sits on its last row or past the end, and this moves it back
    ''' to the page's first row without keeping the fetched row. With PageSize 5 and 5 rows it
    ''' fetches RELATIVE -4; with only 3 rows it fetches RELATIVE -3 from past the end and records 3
    ''' in LastRowCount.
    ''' </summary>
    Private Sub RowOnPageTop(ByVal TableName As String)
        'PageSize選択の場合で、ページの先頭にまだ行が存在する場合
        If PageSize > 1 And DataSet.Tables(TableName).Rows.Count > 0 Then
            If DataSet.Tables(TableName).Rows.Count = PageSize Then
                Command.CommandText = "FETCH RELATIVE -" & _
                                    CStr(PageSize - 1) & " FROM " & _
                                    TableName & "_cursor"
            Else
                Command.CommandText = "FETCH RELATIVE -" & _
                                    CStr(DataSet.Tables(TableName).Rows.Count) & " FROM " & _
                                    TableName & "_cursor"
                LastRowCount = DataSet.Tables(TableName).Rows.Count
            End If
            Command.ExecuteNonQuery()
        End If

    End Sub


    ''' <summary>
    ''' Starting from the current page's first row, RELATIVE -PageSize lands on the previous page's
    ''' first row.
    ''' </summary>
    Public Sub MovePrevious(ByVal TableName As String)
        '移動すると必ずEOFはFalse
        Dim i As Integer
        For i = 0 To UBound(BOF_EOF)
            If BOF_EOF(i).TableName = TableName Then
                BOF_EOF(i).EOF_value = False
                Exit For
            End If
        Next
        '現在のレコードセットをクリアー
        DataSet.Tables(TableName).Clear()
        'カーソルの位置を１ページ前にずらす
        Command.CommandText = "FETCH RELATIVE -" & _
                            CStr(PageSize) & " FROM " & _
                            TableName & "_cursor"
        'データの読込み
        adpResult.SelectCommand = Command
        adpResult.Fill(DataSet, TableName)
        ' No row means the jump went before the start, so BOF is flagged and the first page is
        ' shown instead.
        If DataSet.Tables(TableName).Rows.Count = 0 Then
            BOF_EOF(i).BOF_value = True
            Command.CommandText = "FETCH FIRST FROM " & _
                                    TableName & "_cursor"
            adpResult.SelectCommand = Command
            adpResult.Fill(DataSet, TableName)
        Else : BOF_EOF(i).BOF_value = False
        End If
        ' One less than PageSize because the page's first row is already loaded.
        GetPage(TableName, PageSize - 1)
        'Pagesize選択の場合でBOFの確認
        RowOnPageTop(TableName)
    End Sub

    ''' <summary>
    ''' RELATIVE +PageSize from the page's first row lands on the next page's first row.
    ''' </summary>
    Public Sub MoveNext(ByVal TableName As String)
        Dim i As Integer
        For i = 0 To UBound(BOF_EOF)
            If BOF_EOF(i).TableName = TableName Then
                BOF_EOF(i).BOF_value = False
                Exit For
            End If
        Next
        DataSet.Tables(TableName).Clear()
        Command.CommandText = "FETCH RELATIVE " & _
                            CStr(PageSize) & " FROM " & _
                            TableName & "_cursor"
        'データの読込み
        adpResult.SelectCommand = Command
        adpResult.Fill(DataSet, TableName)
        ' No row means the jump ran past the end, so EOF is set and the last page is reloaded:
        ' with a 3-row last page, RELATIVE -3 returns its first row and GetPage fetches the other
        ' 2.
        If DataSet.Tables(TableName).Rows.Count = 0 Then
            BOF_EOF(i).EOF_value = True
            Command.CommandText = "FETCH RELATIVE -" & _
                                CStr(LastRowCount) & " FROM " & _
                                TableName & "_cursor"
            adpResult.SelectCommand = Command
            adpResult.Fill(DataSet, TableName)
            GetPage(TableName, LastRowCount - 1)
            ' The cursor is then moved back to that page's first row, mirroring RowOnPageTop,
            ' without changing LastRowCount.
            If PageSize > 1 Then
                If DataSet.Tables(TableName).Rows.Count = PageSize Then
                    Command.CommandText = "FETCH RELATIVE -" & _
                                        CStr(PageSize - 1) & " FROM " & _
                                        TableName & "_cursor"
                Else
                    Command.CommandText = "FETCH RELATIVE -" & _
                                        CStr(LastRowCount - 1) & " FROM " & _
                                        TableName & "_cursor"
                End If
                Command.ExecuteNonQuery()
            End If
        Else
            BOF_EOF(i).EOF_value = False
            GetPage(TableName, PageSize - 1)
            'Pagesize選択の場合でBOFの確認
            RowOnPageTop(TableName)
        End If
    End Sub

    ''' <summary>
    ''' Jumps n whole pages, for example n = -2 with PageSize 10 gives FETCH RELATIVE -20; both
    ''' flags are cleared and are not set again here even when the jump overshoots.
    ''' </summary>
    Public Sub Move(ByVal TableName As String, ByVal n As Integer)
        Dim i As Integer
        For i = 0 To UBound(BOF_EOF)
            If BOF_EOF(i).TableName = TableName Then
                BOF_EOF(i).BOF_value = False
                BOF_EOF(i).EOF_value = False
                Exit For
            End If
        Next
        'nでの移動
        DataSet.Tables(TableName).Clear()
        Command.CommandText = "FETCH RELATIVE " & _
                            CStr(n * PageSize) & " FROM " & _
                            TableName & "_cursor"
        'データの読込み
        adpResult.SelectCommand = Command
        adpResult.Fill(DataSet, TableName)
        'Moveの範囲オーバーの判断
        If DataSet.Tables(TableName).Rows.Count = 0 Then
            ' A backward overshoot falls back to the first row, a forward one steps back
            ' LastRowCount rows from past the end.
            If n < 0 Then
                Command.CommandText = "FETCH FIRST FROM " & _
                                        TableName & "_cursor"
            Else
                Command.CommandText = "FETCH RELATIVE -" & _
                                        CStr(LastRowCount) & " FROM " & _
                                        TableName & "_cursor"
            End If
            'データの読込み
            adpResult.SelectCommand = Command
            adpResult.Fill(DataSet, TableName)
        End If
        GetPage(TableName, PageSize - 1)
        'Pagesize選択の場合でBOFの確認
        RowOnPageTop(TableName)
    End Sub

    ''' <summary>
    ''' The second FETCH FIRST returns the cursor to row 1 after the page is filled, in place of
    ''' RowOnPageTop.
    ''' </summary>
    Public Sub MoveFirst(ByVal TableName As String)
        Dim i As Integer
        For i = 0 To UBound(BOF_EOF)
            If BOF_EOF(i).TableName = TableName Then
                BOF_EOF(i).BOF_value = False
                BOF_EOF(i).EOF_value = False
                Exit For
            End If
        Next
        'MoveFirst時には必ずBOFとEOFをFalseとする。
        'レコードセットの先頭に移動する
        DataSet.Tables(TableName).Clear()
        Command.CommandText = "FETCH FIRST FROM " & _
                            TableName & "_cursor"
        'データの読込み
        adpResult.SelectCommand = Command
        adpResult.Fill(DataSet, TableName)
        GetPage(TableName, PageSize - 1)
        If PageSize > 1 Then
            Command.CommandText = "FETCH FIRST FROM " & _
                            TableName & "_cursor"
            Command.ExecuteNonQuery()
        End If
    End Sub
    ''' <summary>
    ''' With 23 rows and PageSize 10, FETCH LAST reaches row 23, RELATIVE -9 loads row 14 and
    ''' GetPage adds rows 15 to 23, so the final page is always full when enough rows exist.
    ''' </summary>
    Public Sub MoveLast(ByVal TableName As String)
        Dim i As Integer
        For i = 0 To UBound(BOF_EOF)
            If BOF_EOF(i).TableName = TableName Then
                BOF_EOF(i).BOF_value = False
                BOF_EOF(i).EOF_value = False
                Exit For
            End If
        Next
        'MoveLast時には必ずBOFとEOFをFalseとする。
        DataSet.Tables(TableName).Clear()
        '一旦レコードセットの最終行に移動する
        Command.CommandText = "FETCH LAST FROM " & _
                        TableName & "_cursor"
        Command.ExecuteNonQuery()
        '最終行を含むレコードセットを取得するためにポインタを最終行より－1ページ
        '移動する。
        Command.CommandText = "FETCH RELATIVE -" & _
                            CStr(PageSize - 1) & " FROM " & _
                            TableName & "_cursor"
        'データの読込み
        adpResult.SelectCommand = Command
        adpResult.Fill(DataSet, TableName)
        GetPage(TableName, PageSize - 1)
        'Pagesize選択の場合でBOFの確認
        RowOnPageTop(TableName)
    End Sub
    ''' <summary>
    ''' Returns the flag stored by the last navigation for the first entry whose name matches.
    ''' </summary>
    Public Function BOF(ByVal TableName As String) As Boolean
        Dim i As Integer
        For i = 0 To UBound(BOF_EOF) - 1
            If BOF_EOF(i).TableName = TableName Then Exit For
        Next
        If BOF_EOF(i).BOF_value Then BOF = True Else BOF = False
    End Function

    Public Function EOF(ByVal TableName As String) As Boolean
        Dim i As Integer
        For i = 0 To UBound(BOF_EOF) - 1
            If BOF_EOF(i).TableName = TableName Then Exit For
        Next
        If BOF_EOF(i).EOF_value Then EOF = True Else EOF = False
    End Function

    ''' <summary>
    ''' Writes row 0 of the table back to the row under the cursor, so it only makes sense when the
    ''' page holds exactly that row.
    ''' </summary>
    Public Sub Update(ByVal TableName As String)

        'テーブル名とオフセットを選択
        Dim ColumnName As String
        Dim ColumnOffset As Integer

        '更新文の組み立て
        Dim UpdateSql As String
        UpdateSql = ""

        'PageSizeが１以外の場合、更新処理はできない。
        If PageSize <> 1 Then
            MsgBox("PageSizeプロパティが1以外の場合、更新処理はできません。")
            Exit Sub
        End If

        ' Parameters are cleared before and after because the command object is shared with every
        ' other statement.
        Command.Parameters.Clear()
        For ColumnOffset = 0 To DataSet.Tables(TableName).Columns.Count - 1
            ColumnName = DataSet.Tables(TableName).Columns(ColumnOffset).ColumnName
            ' The column named rowstat is left out of the SET list; the other parameters are named
            ' by column offset, so names stay unique even though one offset is skipped.
            If ColumnName <> "rowstat" Then
                UpdateSql = UpdateSql & _
                            "," & ColumnName & "=@p" & CStr(ColumnOffset)
                Command.Parameters.Add(New SqlClient.SqlParameter("@p" & CStr(ColumnOffset), _
                            DataSet.Tables(TableName).Rows(0).Item(ColumnOffset)))
            End If
        Next
        ' Drops the leading comma added before the first assignment.
        UpdateSql = Mid(UpdateSql, 2)

        'コマンドキャレットがある位置を更新
        Command.CommandText = "UPDATE " & TableName & " SET " & _
                            UpdateSql & _
                            " WHERE CURRENT OF " & TableName & _
                            "_cursor"
        Command.ExecuteNonQuery()
        Command.Parameters.Clear()

    End Sub

    ''' <summary>
    ''' Deletes the row under the cursor on the server; the loaded DataSet row is not removed.
    ''' </summary>
    Public Sub Delete(ByVal TableName As String)
        If PageSize <> 1 Then
            MsgBox("PageSizeプロパティが1以外の場合、削除処理はできません。")
            Exit Sub
        End If

        Command.CommandText = "DELETE FROM " & TableName & _
                            " WHERE CURRENT OF " & TableName & _
                            "_cursor"
        Command.ExecuteNonQuery()
    End Sub

    Public Sub Close()
        '切断
        DBConnection.Close()
    End Sub

    ''' <summary>
    ''' Removes the loaded table, then closes and deallocates the cursor so its name can be declared
    ''' again.
    ''' </summary>
    Public Sub ReleaseResult(ByVal TableName As String)
        'DataSetの解放
        DataSet.Tables.Remove(TableName)
        Command.CommandText = "CLOSE " & TableName & "_cursor DEALLOCATE " & TableName & "_cursor"
        Command.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Only drops the references; server cursors stay open until ReleaseResult or Close.
    ''' </summary>
    Public Sub ReleaseAllResult()
        If Not IsNothing(DataSet) Then
            DataSet = Nothing
            DataAdapter = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Runs CommandText through a local adapter and DataSet that shadow the fields of the same
    ''' names; when pDataSet is Nothing a new DataSet is handed back through the ByRef argument,
    ''' otherwise rows are added to the given one.
    ''' </summary>
    Public Function Fill(ByRef pDataSet As Object, ByVal TableName As String) As Object
        Command.CommandText = CommandText
        Dim adpResult As New SqlClient.SqlDataAdapter()
        Dim DataSet As New DataSet()
        adpResult.SelectCommand = Command
        If IsNothing(pDataSet) Then
            adpResult.Fill(DataSet, TableName)
            pDataSet = DataSet
        Else
            adpResult.Fill(pDataSet, TableName)
        End If
        DataAdapter = adpResult
    End Function

    ''' <summary>
    ''' Like ExecuteNonQuery below, copies CommandText into the shared command before running it.
    ''' </summary>
    Public Function ExecuteReader() As Object
        Command.CommandText = CommandText
        ExecuteReader = Command.ExecuteReader()
    End Function

    Public Function ExecuteNonQuery() As Integer
        Command.CommandText = CommandText
        ExecuteNonQuery = Command.ExecuteNonQuery()
    End Function

    Public Function DataTables(ByVal TableName As String) As Object
        DataTables = DataSet.Tables(TableName)
    End Function

    ''' <summary>
    ''' Returns the single loaded row; with any other PageSize a message is shown and Nothing is
    ''' returned.
    ''' </summary>
    Public Function DataResults(ByVal TableName As String) As Object
        If PageSize <> 1 Then
            MsgBox("PageSizeプロパティが1以外の場合、DataResultsプロパティは使用できません。")
            Exit Function
        End If
        DataResults = DataSet.Tables(TableName).Rows(0)
    End Function
End Class
