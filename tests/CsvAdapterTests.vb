Imports DalleTro
Imports DalleTro.Data

Public Class CsvAdapterTests
    ''' <summary>
    ''' xUnit builds a fresh instance for each test, so every test starts with a new adapter at its
    ''' default settings and an empty message list.
    ''' </summary>
    Private Adapter As New CsvAdapter
    Private Messages As New List(Of MessageTypes)
    Private LastProgress As ProgressChangedEventArgs

    Public Sub New()
        AddHandler Adapter.MessageInvoked, Sub(s, e) Messages.Add(e.MessageType)
        AddHandler Adapter.ProgressChanged, Sub(s, e) LastProgress = New ProgressChangedEventArgs(e.Minimum, e.Maximum, e.Value)
    End Sub

    <Fact>
    Public Sub DecodesHeaderAndDataWithEvents()
        ' Line ends are mixed, CRLF after the header and a bare LF before the last row, and both
        ' end a row; the comma inside quotes stays part of "Doe, John".
        Dim Table As DataTable = Adapter.CsvToTable("Name,City" & vbCrLf & """Doe, John"",Bern" & vbLf & "Ann,""Zug""")
        Assert.Equal({"Name", "City"}, Table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal(2, Table.Rows.Count)
        Assert.Equal("Doe, John", Table.Rows(0)("Name"))
        Assert.Equal("Zug", Table.Rows(1)("City"))
        Assert.Equal(New MessageTypes() {MessageTypes.Beginn, MessageTypes.Complete}, Messages.ToArray)
        ' Progress counts lines: the header plus two data rows gives Maximum 3, and Value reaches
        ' 3 by the end.
        Assert.Equal(3.0, LastProgress.Maximum)
        Assert.Equal(3.0, LastProgress.Value)
    End Sub

    <Fact>
    Public Sub MergesDataOnlyUnderAutomaticColumnNames()
        Dim Table As New DataTable
        Table.Columns.Add("Column3")
        Adapter.DataMode = CsvDataModes.DataOnly
        Adapter.CsvToTable("a,b", Table)
        Adapter.CsvToTable("c,d", Table)
        ' Each DataOnly call adds its own columns, numbered on after Column3: "a,b" goes to
        ' Column4 and Column5, "c,d" to Column6 and Column7, so row 1 holds "d" in Column7.
        Assert.Equal({"Column3", "Column4", "Column5", "Column6", "Column7"}, Table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal(2, Table.Rows.Count)
        Assert.Equal("d", Table.Rows(1)("Column7"))
    End Sub

    <Fact>
    Public Sub RoundTripsTypedColumns()
        Dim Table As New DataTable
        Table.Columns.Add("Id", GetType(Integer))
        Table.Columns.Add("Name", GetType(String))
        Table.Rows.Add(2, "b")
        Table.Rows.Add(1, "a;x")
        Table.Rows.Add(DBNull.Value, "say ""hi"";" & vbLf & "bye")
        Adapter.DataMode = CsvDataModes.TypesAndHeaderAndData
        Adapter.Delimiter = ";"c
        Adapter.WindowsEndOfLine = False
        ' The empty second argument applies no filter, and the third sorts by Id, so the DBNull
        ' row comes first, then 1, then 2.
        Dim sCsv As String = Adapter.TableToCSV(Table, "", "Id")
        ' Fields holding the delimiter, a quote or a line break are enclosed with inner quotes
        ' doubled, while "b" stays bare; DBNull writes as an empty field, and with
        ' WindowsEndOfLine False the lines are joined by LF.
        Assert.Equal("System.Int32;System.String" & vbLf & "Id;Name" & vbLf & ";""say """"hi"""";" & vbLf & "bye""" & vbLf & "1;""a;x""" & vbLf & "2;b", sCsv)
        ' Maximum 5 is the types line, the header and three rows.
        Assert.Equal(5.0, LastProgress.Maximum)

        Dim Decoded As DataTable = Adapter.CsvToTable(sCsv)
        Assert.Equal(GetType(Integer), Decoded.Columns("Id").DataType)
        Assert.Equal(3, Decoded.Rows.Count)
        ' The types line makes Id an Integer column again, and its empty field decodes to DBNull.
        Assert.Equal(DBNull.Value, Decoded.Rows(0)("Id"))
        Assert.Equal("say ""hi"";" & vbLf & "bye", Decoded.Rows(0)("Name"))
        Assert.Equal(1, Decoded.Rows(1)("Id"))
        Assert.Equal("a;x", Decoded.Rows(1)("Name"))
        ' Value counts physical lines: the five LFs, one of them inside the quoted field, make 6.
        Assert.Equal(6.0, LastProgress.Value)
    End Sub

    <Fact>
    Public Sub EncodesFilteredRowStatesWithForcedEnclosing()
        Dim Table As New DataTable
        Table.Columns.Add("Name")
        Table.Columns.Add("Size", GetType(Integer))
        Table.Rows.Add("old", 1)
        Table.AcceptChanges()
        Table.Rows.Add("new", 2)
        Table.Rows.Add("big", 30)
        Adapter.DataMode = CsvDataModes.DataOnly
        Adapter.ForceStringEnclosing = True
        ' Only the two rows added after AcceptChanges are written; ForceStringEnclosing quotes the
        ' string column even without special characters, while the Integer column stays bare, and
        ' the default line end here is CRLF.
        Assert.Equal("""new"",2" & vbCrLf & """big"",30", Adapter.TableToCSV(Table, "", "", DataRowState.Added))
        ' The second argument is a DataTable filter expression; only "big" has Size above 5.
        Assert.Equal("""big"",30", Adapter.TableToCSV(Table, "Size > 5"))
    End Sub

    <Fact>
    Public Sub RejectsARowWithAnotherColumnCount()
        Dim Table As New DataTable
        Dim ex = Assert.Throws(Of CsvDataOutOfRangeException)(Sub() Adapter.CsvToTable("A,B" & vbCrLf & "1,2" & vbCrLf & "3", Table))
        Assert.Equal(2, ex.AtLine)
        Assert.Equal(2, ex.AtColumn)
        ' The row decoded before the short row "3" stays in the table, so a failed decode keeps
        ' what it has already added.
        Assert.Equal(1, Table.Rows.Count)
        Assert.Equal(MessageTypes.Err, Messages.Last)
        ' The quote encloses fields, so it cannot also serve as the delimiter.
        Assert.Throws(Of ArgumentException)(Sub() Adapter.Delimiter = """"c)
    End Sub
End Class
