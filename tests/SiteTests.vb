' The site's jobs through its pages, driven as a browser posts them; ./test starts the site for them.
Public Class SiteTests
    Shared ReadOnly Client As New HttpClient With {.BaseAddress = New Uri("http://127.0.0.1:8080/")}
    Dim Page, Html As String

    Function Open(address As String) As String
        Page = address
        Html = Client.GetStringAsync(Page).Result
        Return Html
    End Function

    ' Posts the page back with the hidden fields of the last answer and the given names and values
    Function Post(ParamArray fields As String()) As String
        Dim form = Regex.Matches(Html, "name=""(__\w+)"" id=""\1"" value=""([^""]*)""").ToDictionary(Function(m) m.Groups(1).Value, Function(m) m.Groups(2).Value)
        For i = 0 To fields.Length - 1 Step 2
            form(fields(i)) = fields(i + 1)
        Next
        Html = Client.PostAsync(Page, New FormUrlEncodedContent(form)).Result.Content.ReadAsStringAsync().Result
        Return Html
    End Function

    <Fact> Sub ConnectionTestConnects()
        Open("ConnectionTest.aspx")
        Assert.Contains("Connection Established...", Post("btnTest", "Test Connection"))
    End Sub

    <Fact> Sub CreatedTableIsListedAndCounted()
        Dim count = CInt(Regex.Match(Open("DBClient.aspx"), "Total Tables :(\d+)").Groups(1).Value)
        Post("txtDDL", "create table Listed(id int)", "BtnExecute", "Execute")
        Assert.Contains("value=""Listed"">Listed</option>", Open("DBClient.aspx"))
        Assert.Contains("Total Tables :" & count + 1, Html)
    End Sub

    <Fact> Sub QueryFillsTheGrid()
        Open("DBClient.aspx")
        Post("txtDDL", "create table Queried(name varchar(20)); insert into Queried values ('first row')", "BtnExecute", "Execute")
        Assert.Contains("<td>first row</td>", Post("txtQuery", "select * from Queried", "BtnRun", "Run"))
    End Sub

    <Fact> Sub PagerShowsTheNextPage()
        Open("DBClient.aspx")
        Post("txtDDL", "create table Paged(v int); insert into Paged values (1),(2),(3),(4),(5),(6),(7),(8),(9),(10),(11)", "BtnExecute", "Execute")
        Assert.DoesNotContain("<td>11</td>", Post("txtQuery", "select * from Paged", "BtnRun", "Run"))
        Assert.Contains("<td>11</td>", Post("txtQuery", "select * from Paged", "__EVENTTARGET", Regex.Match(Html, "DataGrid1\$\w+\$\w+").Value))
    End Sub

    <Fact> Sub StructureListsTheColumns()
        Open("DBClient.aspx")
        Post("txtDDL", "create table Shaped(height real, label text)", "BtnExecute", "Execute")
        Open("DBClient.aspx")
        Post("DrpTables", "Shaped", "BtnStructure", "Structure")
        Assert.Contains("<td>height</td>", Html)
        Assert.Contains("<td>label</td>", Html)
    End Sub

    ' Runs the page's own script and the table list's onclick in node, over a stand-in for the two fields
    <Fact> Sub ShowSqlFillsTheQueryBox()
        Open("DBClient.aspx")
        Dim script = "var fields = {DrpTables: {selectedIndex: 0, value: 'Odd]Name'}, txtQuery: {}};" &
            "var document = {getElementById: function (id) { return fields[id]; }};" &
            Regex.Match(Html, "<script type=""text/javascript"">([^<]*ShowSql[^<]*)</script>").Groups(1).Value &
            Regex.Match(Html, "OnClick=""([^""]*)""").Groups(1).Value & ";console.log(fields.txtQuery.value)"
        Dim node = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("node", {"-e", script}) With {.RedirectStandardOutput = True})
        Assert.Equal("Select * from [Odd]]Name]", node.StandardOutput.ReadToEnd().Trim())
    End Sub

    ' Established connections from this machine to the database on 127.0.0.1:1433
    Shared Function DatabaseConnections() As Integer
        Return Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties().GetActiveTcpConnections().Count(Function(c) c.RemoteEndPoint.Port = 1433 AndAlso c.State = Net.NetworkInformation.TcpState.Established)
    End Function

    ' A failed statement gives its connection back to the pool: the next one opens no new connection
    <Fact> Sub BadStatementShowsTheDatabaseMessage()
        Open("DBClient.aspx")
        Dim connections = DatabaseConnections()
        Assert.Matches("LblError[^>]*>[^<]*no such table: Missing", Post("txtDDL", "drop table Missing", "BtnExecute", "Execute"))
        Post("txtDDL", "drop table Missing", "BtnExecute", "Execute")
        Assert.Equal(connections, DatabaseConnections())
    End Sub
End Class
