' The jobs of the two programs and of the library, each from the rows of pubs.sql.
Public Class Jobs
    Implements IDisposable
    ''' <summary>
    ''' Read once per class; both the form programs and the library tests reach the database through
    ''' this connection string. The login of App.config, checked in the form tests, sits in the same
    ''' "pubs" entry.
    ''' </summary>
    Shared ReadOnly Pubs As String = ConfigurationManager.ConnectionStrings("pubs").ConnectionString
    Const Query = "SELECT au_id,au_fname,au_lname FROM authors"
    ''' <summary>
    ''' Each UDAs that Result opens is added here so that Dispose can close its connection even when
    ''' an assertion stops the test before its own Close.
    ''' </summary>
    Private ReadOnly Results As New List(Of UDAs)

    Sub New()
        ' xUnit builds a new instance for each test, so this reset runs before every test.
        ' Clearing the pools first ends connections that an earlier test left open, so nothing
        ' they still hold outlasts the reset.
        SqlConnection.ClearAllPools() ' what an earlier test left open is committed and closed
        ' The whole of pubs.sql is sent as one batch to put the ten authors back, so every test
        ' starts from the same rows.
        Dim uda As New UDAs With {.CommandText = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "pubs.sql"))}
        uda.Open(Pubs)
        uda.ExecuteNonQuery()
        uda.Close()
    End Sub

    ' A failed test leaves nothing open that would hold up the next one's reset.
    Sub Dispose() Implements IDisposable.Dispose
        ' The list is copied with ToArray because closing a form removes it from OpenForms while
        ' the loop would still be walking it. Closing runs each form's Closing handler, which
        ' releases its result and connection.
        For Each form In Application.OpenForms.Cast(Of Form).ToArray()
            form.Close()
        Next
        For Each uda In Results
            uda.DBConnection.Close()
        Next
    End Sub

    ' One of the two programs' forms, shown, with 接続 clicked.
    Function Connect(program As String) As Form
        Dim file = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, program)
        ' Both programs declare WindowsApplication1.Form1, so one type name serves either
        ' executable.
        Dim form As Form = Activator.CreateInstance(Assembly.LoadFrom(file).GetType("WindowsApplication1.Form1"))
        form.Show()
        Click(form, "btnConnect")
        Return form
    End Function

    ' Clicks a button; returns the text of the message box that the click opened, once it is closed.
    Function Click(form As Form, button As String) As String
        ' The click goes through Answer so that a MsgBox opened by the click is caught and closed
        ' instead of blocking the test.
        Return Answer(Sub() CType(form.Controls(button), Button).PerformClick())
    End Function

    Function Answer(action As Action) As String
        Dim text As String = Nothing
        ' MsgBox runs a modal loop that keeps pumping window messages, so this timer still ticks
        ' while the box is open. Without an open box the click returns before any tick, text stays
        ' Nothing, and a test's Assert.Null therefore means that no message was shown.
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   For Each box As Form In Application.OpenForms
                                       If box.GetType().Name = "MessageBoxForm" Then
                                           ' The text is taken from a private field of the box
                                           ' found by reflection, then the box is closed, which
                                           ' lets the modal call, and with it the action, return.
                                           text = box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)
                                           box.Close()
                                           Exit For
                                       End If
                                   Next
                               End Sub
        timer.Start()
        action()
        timer.Dispose()
        Return text
    End Function

    Function Library(form As Form) As UDAs
        ' Both forms keep their UDAs in a private field named UDA, which is read here by
        ' reflection.
        Return form.GetType().GetField("UDA", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form)
    End Function

    ' The first names in a table, in its order.
    Function Names(table As DataTable) As String
        ' Values come in the table's row order, so a test compares pages and rows as one string.
        Return String.Join(" ", table.Rows.Cast(Of DataRow).Select(Function(row) row("au_fname")))
    End Function

    Function Grid(form As Form) As String
        ' WindowsApplication1 sets the grid's DataSource to the "authors" table, which holds only
        ' the current page.
        Return Names(CType(form.Controls("DataGrid1"), DataGrid).DataSource)
    End Function

    ' The first names that the database holds now.
    Function Stored() As String
        ' A separate connection, ordered by au_id, shows what was committed, independent of any
        ' form's cursor.
        Dim uda As New UDAs With {.CommandText = "SELECT au_fname FROM authors ORDER BY au_id"}
        Dim data As Object = Nothing
        uda.Open(Pubs)
        uda.Fill(data, "authors")
        uda.Close()
        Return Names(data.Tables("authors"))
    End Function

    <Fact>
    Sub Form1ConnectShowsTheFirstPage()
        Dim form = Connect("WindowsApplication1.exe")
        ' PageSize is 4 in Form1_Load, so the first page shows four names.
        Assert.Equal("Aiko Ben Chika Dan", Grid(form))
        Assert.True(form.Controls("btnNext").Enabled And form.Controls("btnPre").Enabled And form.Controls("btnFirst").Enabled And form.Controls("btnLast").Enabled)
        Assert.Contains("user id=tester", Library(form).DBConnection.ConnectionString) ' the login of App.config
        form.Close()
    End Sub

    ' Ten rows, four a page: the last page holds two.
    <Fact>
    Sub Form1PagesForwardAndBackWithEndMessages()
        Dim form = Connect("WindowsApplication1.exe")
        Assert.Null(Click(form, "btnNext"))
        Assert.Equal("Emi Frank Gen Hana", Grid(form))
        Assert.Null(Click(form, "btnNext"))
        Assert.Equal("Ivan Jun", Grid(form))
        ' With rows 1–4, 5–8 and 9–10 as pages, the third page is reached without a message; only
        ' the move past it sets EOF, and the grid keeps showing that last page.
        Assert.Equal("最後のレコードです", Click(form, "btnNext"))
        Assert.Equal("Ivan Jun", Grid(form))
        Assert.Null(Click(form, "btnPre"))
        Assert.Equal("Emi Frank Gen Hana", Grid(form))
        Assert.Null(Click(form, "btnPre"))
        ' The move onto the first page sets no BOF; only the attempt to go before it does.
        Assert.Equal("最初のレコードです", Click(form, "btnPre"))
        Assert.Equal("Aiko Ben Chika Dan", Grid(form))
        form.Close()
    End Sub

    <Fact>
    Sub Form1LastAndFirst()
        Dim form = Connect("WindowsApplication1.exe")
        Click(form, "btnLast")
        ' MoveLast fills a whole page ending at the last row (rows 7–10), unlike paging forward,
        ' which left only rows 9 and 10.
        Assert.Equal("Gen Hana Ivan Jun", Grid(form))
        Click(form, "btnFirst")
        Assert.Equal("Aiko Ben Chika Dan", Grid(form))
        form.Close()
    End Sub

    <Theory>
    <InlineData("WindowsApplication1.exe")>
    <InlineData("Form1.2.exe")>
    Sub ClosingReleasesTheResultAndTheConnection(program As String)
        Dim form = Connect(program)
        Dim uda = Library(form)
        form.Close()
        ' Form1_Closing calls ReleaseAllResult before Close, so afterwards the DataSet is Nothing
        ' and the connection is closed.
        Assert.Null(uda.DataSet)
        Assert.Equal(ConnectionState.Closed, uda.DBConnection.State)
    End Sub

    <Fact>
    Sub Form12ConnectShowsTheFirstAuthor()
        Dim form = Connect("Form1.2.exe")
        Assert.Equal("111-11-1001 Aiko Tanaka", form.Controls("txtAuid").Text & " " & form.Controls("txtFname").Text & " " & form.Controls("txtLname").Text)
        Assert.True(form.Controls("btnUPD").Enabled And form.Controls("btnDEL").Enabled)
        Assert.Contains("user id=tester", Library(form).DBConnection.ConnectionString)
        form.Close()
    End Sub
    <Fact>
    Sub Form12MovesOneAuthorWithEndMessages()
        ' Form1.2 sets no PageSize, and here each click moves exactly one author.
        Dim form = Connect("Form1.2.exe")
        Assert.Null(Click(form, "btnNext"))
        Assert.Equal("Ben", form.Controls("txtFname").Text)
        Assert.Null(Click(form, "btnPre"))
        Assert.Equal("最初のレコードです", Click(form, "btnPre"))
        Assert.Equal("Aiko", form.Controls("txtFname").Text)
        ' Nine moves from Aiko reach Jun, the tenth row; the next move sets EOF and leaves Jun
        ' shown.
        For i = 1 To 9
            Click(form, "btnNext")
        Next
        Assert.Equal("最後のレコードです", Click(form, "btnNext"))
        Assert.Equal("Jun", form.Controls("txtFname").Text)
        form.Close()
    End Sub

    <Fact>
    Sub Form12UpdateWritesTheEditedAuthor()
        Dim form = Connect("Form1.2.exe")
        Click(form, "btnNext")
        ' The binding writes the text back to the row only when focus leaves the box, so moving
        ' focus to btnUPD is what puts Benjamin into the row before Update runs.
        form.Controls("txtFname").Focus()
        form.Controls("txtFname").Text = "Benjamin"
        form.Controls("btnUPD").Focus()
        Assert.StartsWith("UPDATE authors SET au_id=@p0,au_fname=@p1,au_lname=@p2 WHERE CURRENT OF authors_cursor", Click(form, "btnUPD"))
        form.Close()
        ' Closing the form releases the cursor first; only then does a fresh connection see the
        ' edit.
        Assert.Equal("Aiko Benjamin Chika Dan Emi Frank Gen Hana Ivan Jun", Stored())
    End Sub

    <Fact>
    Sub Form12DeleteRemovesTheAuthor()
        Dim form = Connect("Form1.2.exe")
        Click(form, "btnNext")
        Assert.StartsWith("DELETE FROM authors WHERE CURRENT OF authors_cursor", Click(form, "btnDEL"))
        form.Close()
        Assert.Equal("Aiko Chika Dan Emi Frank Gen Hana Ivan Jun", Stored())
    End Sub
    Function Result(pageSize As Integer) As UDAs
        ' Setting ConnectionString and then calling Open without an argument is the library's
        ' other way to connect, besides Open(Pubs).
        Dim uda As New UDAs With {.ConnectionString = Pubs, .PageSize = pageSize}
        uda.Open()
        Results.Add(uda)
        uda.GetResultSet("authors", Query)
        Return uda
    End Function

    <Fact>
    Sub OpenAndClose()
        Dim uda As New UDAs With {.ConnectionString = Pubs}
        uda.Open()
        Assert.Equal(ConnectionState.Open, uda.DBConnection.State)
        uda.Close()
        Assert.Equal(ConnectionState.Closed, uda.DBConnection.State)
        uda.Open(Pubs)
        Assert.Equal(ConnectionState.Open, uda.DBConnection.State)
        uda.Close()
    End Sub

    ' Ten rows, three a page.
    <Fact>
    Sub MovesThroughPages()
        Dim uda = Result(3)
        Assert.Equal("Aiko Ben Chika", Names(uda.DataTables("authors")))
        uda.MoveNext("authors")
        Assert.Equal("Dan Emi Frank", Names(uda.DataTables("authors")))
        uda.MovePrevious("authors")
        Assert.Equal("Aiko Ben Chika", Names(uda.DataTables("authors")))
        Assert.False(uda.BOF("authors"))
        ' Move is relative and counts pages: two pages on from the first page is rows 7–9.
        uda.Move("authors", 2)
        Assert.Equal("Gen Hana Ivan", Names(uda.DataTables("authors")))
        uda.MoveNext("authors")
        Assert.Equal("Jun", Names(uda.DataTables("authors")))
        Assert.False(uda.EOF("authors"))
        uda.MoveNext("authors")
        ' The first MoveNext onto the one-row page keeps EOF False; only the next one sets it, and
        ' the page stays at Jun.
        Assert.True(uda.EOF("authors"))
        Assert.Equal("Jun", Names(uda.DataTables("authors")))
        uda.MoveFirst("authors")
        Assert.Equal("Aiko Ben Chika", Names(uda.DataTables("authors")))
        Assert.False(uda.EOF("authors"))
        uda.MoveLast("authors")
        ' As with the form, MoveLast shows the last three rows rather than the lone Jun.
        Assert.Equal("Hana Ivan Jun", Names(uda.DataTables("authors")))
        uda.ReleaseResult("authors")
        uda.Close()
    End Sub

    <Fact>
    Sub MovePastEitherEndStopsAtThatEnd()
        Dim uda = Result(4)
        ' Five pages of four would pass the end; Move stops at the last full page, and a move of
        ' -5 stops at the first, without setting BOF or EOF.
        uda.Move("authors", 5)
        Assert.Equal("Gen Hana Ivan Jun", Names(uda.DataTables("authors")))
        uda.Move("authors", -5)
        Assert.Equal("Aiko Ben Chika Dan", Names(uda.DataTables("authors")))
        Assert.False(uda.BOF("authors") Or uda.EOF("authors"))
        uda.ReleaseResult("authors")
        uda.Close()
    End Sub

    <Fact>
    Sub DataResultsUpdateAndDeleteTheRowUnderTheCursor()
        Dim uda = Result(1)
        uda.MoveNext("authors")
        ' With one row to a page, DataResults is the row under the cursor; the edit goes to the
        ' database through Update, and the following MoveNext and Delete remove Chika.
        uda.DataResults("authors")("au_fname") = "Benjamin"
        uda.Update("authors")
        uda.MoveNext("authors")
        uda.Delete("authors")
        uda.ReleaseResult("authors")
        uda.Close()
        Assert.Equal("Aiko Benjamin Dan Emi Frank Gen Hana Ivan Jun", Stored())
    End Sub

    <Fact>
    Sub PagesOfMoreThanOneRowRefuseUpdateDeleteAndDataResults()
        Dim uda = Result(2)
        uda.DataTables("authors").Rows(0)("au_fname") = "Changed"
        ' With two rows to a page the library refuses Update, Delete and DataResults with a
        ' message box; Stored then proves that the edit to row 0 was never written.
        Assert.Equal("PageSizeプロパティが1以外の場合、更新処理はできません。", Answer(Sub() uda.Update("authors")))
        Assert.Equal("PageSizeプロパティが1以外の場合、削除処理はできません。", Answer(Sub() uda.Delete("authors")))
        Dim row As Object = 0
        Assert.Equal("PageSizeプロパティが1以外の場合、DataResultsプロパティは使用できません。", Answer(Sub() row = uda.DataResults("authors")))
        Assert.Null(row)
        uda.ReleaseResult("authors")
        uda.Close()
        Assert.Equal("Aiko Ben Chika Dan Emi Frank Gen Hana Ivan Jun", Stored())
    End Sub

    <Fact>
    Sub ReleaseResultClosesTheCursorAndReleaseAllResultTheData()
        Dim uda = Result(4)
        uda.ReleaseResult("authors")
        Assert.False(uda.DataSet.Tables.Contains("authors"))
        ' Getting the same name again succeeds only because ReleaseResult closed the earlier
        ' cursor.
        uda.GetResultSet("authors", Query) ' the cursor's name is free again
        uda.ReleaseResult("authors")
        uda.ReleaseAllResult()
        Assert.Null(uda.DataSet)
        uda.Close()
    End Sub

    <Fact>
    Sub FillExecuteReaderAndExecuteNonQuery()
        Dim uda As New UDAs With {.CommandText = Query & " WHERE au_lname LIKE 'S%'"}
        uda.Open(Pubs)
        Dim data As Object = Nothing
        uda.Fill(data, "s")
        Assert.Equal("Chika Jun", Names(data.Tables("s")))
        uda.CommandText = Query & " WHERE au_lname LIKE 'M%'"
        ' Fill adds each result as a table of the same DataSet, so "s" and "m" exist side by side.
        uda.Fill(data, "m")
        Assert.Equal("Dan Gen", Names(data.Tables("m")))
        Using reader = uda.ExecuteReader()
            Assert.True(reader.Read())
            Assert.Equal("Moreno", reader("au_lname"))
        End Using
        uda.CommandText = "DELETE FROM authors"
        ' All ten rows go; the constructor restores them for the next test.
        Assert.Equal(10, uda.ExecuteNonQuery())
        uda.Close()
    End Sub

    <Fact>
    Sub ABadStatementReachesTheCallerAsSqlException()
        Dim uda As New UDAs With {.CommandText = "SELECT * FROM nowhere"}
        uda.Open(Pubs)
        Assert.Contains("nowhere", Assert.Throws(Of SqlException)(Sub() uda.ExecuteNonQuery()).Message)
        uda.Close()
    End Sub
End Class
