Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>CsvAdapter class encodes/decodes CSV data to .NET DataTable</summary>
Public Class CsvAdapter

#Region "Variables"
    ''' <summary>
    ''' The default enclosing char is the double quote, and the default delimiter is a comma.
    ''' </summary>
    Private cEnclosingChar As Char = """"c
    Private cDelimiter As Char = ","
    Private iDataMode As CsvDataModes = CsvDataModes.HeaderAndData
    Private bForceStringEnclosing As Boolean = False
    Private EndOfLine As String = vbCrLf
    ''' <summary>
    ''' CurrFields and Bldr are reused by every parse call, so calls on one instance must not
    ''' overlap.
    ''' </summary>
    Private CurrFields As New List(Of String)
    ''' <summary>
    ''' One instance is mutated and raised for every progress step. A handler that keeps the
    ''' reference sees later values.
    ''' </summary>
    Private eaProgressChanged As New ProgressChangedEventArgs(0, 100, 0)
    ''' <summary>
    ''' Matches only the digits of names of the exact form Column followed by digits. Column12 gives
    ''' 12; MyColumn3 does not match.
    ''' </summary>
    Private rgeColName As New Regex("(?<=^Column)\d+$")
    Private Bldr As New StringBuilder
    ''' <summary>Set by GetFields when the line ends inside an enclosed field.</summary>
    Private bOpenField As Boolean = False
#End Region

    ''' <summary>The event handler of the ProgressChanged event</summary>
    ''' <param name="sender">The invoking sender</param>
    ''' <param name="e">Current status/progress container</param>
    Public Event ProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs)
    ''' <summary>The event handler of the MessageInvoked event</summary>
    ''' <param name="sender">The invoking sender</param>
    ''' <param name="e">Current message status container</param>
    Public Event MessageInvoked(ByVal sender As Object, ByVal e As MessageInvokedEventArgs)

    ''' <summary>Creates new instance of CsvAdapter with default enclosing character and delimiter.</summary>
    Public Sub New()
    End Sub

    ''' <summary>Creates new instance of CsvAdapter with specified enclosing character and delimiter.</summary>
    ''' <param name="EnclosingChar">Enclosing character of CSV data text</param>
    ''' <param name="Delimiter">Delimiter of CSV data records</param>
    Public Sub New(ByVal EnclosingChar As Char, ByVal Delimiter As Char)
        ' Assigns the fields directly, so the setter checks for equal chars and CR/LF do not run
        ' here.
        cEnclosingChar = EnclosingChar
        cDelimiter = Delimiter
    End Sub

#Region "Properties"
    ''' <summary>Enclosing character of CSV data text</summary>
    Public Property EnclosingChar() As Char
        Get
            Return cEnclosingChar
        End Get
        Set(ByVal value As Char)
            ' The parser tells fields apart by comparing each char with both the delimiter and the
            ' enclosing char, so the two must differ. CR and LF never reach the parser because
            ' input is split into lines first.
            If value = cDelimiter Then
                Throw New ArgumentException("EnclosingChar must be different from Delimiter", "EnclosingChar")
            ElseIf value = Chr(13) Or value = Chr(10) Then
                Throw New ArgumentException("EnclosingChar must be different from CR and LF", "EnclosingChar")
            Else
                cEnclosingChar = value
            End If
        End Set
    End Property

    ''' <summary>Delimiter of CSV data records</summary>
    Public Property Delimiter() As Char
        Get
            Return cDelimiter
        End Get
        Set(ByVal value As Char)
            If value = cEnclosingChar Then
                Throw New ArgumentException("EnclosingChar must be different from Delimiter", "Delimiter")
            ElseIf value = Chr(13) Or value = Chr(10) Then
                Throw New ArgumentException("Delimiter must be different from CR and LF", "Delimiter")
            Else
                cDelimiter = value
            End If
        End Set
    End Property

    ''' <summary>Adapter data mode</summary>
    ''' <remarks>
    ''' With data modes DataOnly, HeaderAndData, TypesAndData, and TypesAndHeaderAndData
    ''' data is merged on table - if column name is same - and in such cases the columns
    ''' must have same data types otherwise <see cref="ArgumentException"/> is thrown.
    ''' <para>On TableToCSV, if value of cell or header columns contains Delimiter or EnclosingChar, they are automatically enclosed.</para>
    ''' </remarks>
    Public Property DataMode() As CsvDataModes
        Get
            Return iDataMode
        End Get
        Set(ByVal value As CsvDataModes)
            iDataMode = value
        End Set
    End Property

    ''' <summary>Automatically add CRLF instead LF as line-break/end-of-line in CSV creation</summary>
    Public Property WindowsEndOfLine() As Boolean
        Get
            ' True only while line endings are CRLF, the default.
            Return EndOfLine = vbCrLf
        End Get
        Set(ByVal value As Boolean)
            If value Then
                EndOfLine = vbCrLf
            Else
                EndOfLine = vbLf
            End If
        End Set
    End Property

    '''<summary>Enclused String datatypes even if they doesn't contain special characters.</summary>
    Public Property ForceStringEnclosing() As Boolean
        Get
            Return bForceStringEnclosing
        End Get
        Set(ByVal value As Boolean)
            bForceStringEnclosing = value
        End Set
    End Property
#End Region

#Region "CSV 2 .NET DataTable"
    ''' <summary>Converts CSV string to DataTable</summary>
    ''' <param name="CSV">CSV string value to be converted to DataTable</param>
    ''' <returns>Decoded .NET DataTable</returns>
    Public Overloads Function CsvToTable(ByVal CSV As String) As DataTable
        Dim Table As New DataTable
        CsvToTable(CSV, Table)
        Return Table
    End Function

    ''' <summary>Converts CSV string to DataTable.</summary>
    ''' <param name="CSV">CSV string value to be converted to DataTable</param>
    ''' <param name="DataSet">
    ''' .NET DataSet to receive CSV data as DataTable.
    ''' The data is merged (added) on adapter <see cref="CsvAdapter.DataMode"/>.
    ''' </param>
    ''' <remarks><para>On column datatype change data is overwriten over <paramref name="DataSet"/></para></remarks>
    Public Overloads Sub CsvToTable(ByVal CSV As String, ByRef DataSet As DataSet)
        ' Tables.Add creates a new empty table, so data is never merged into a table already in
        ' the DataSet.
        CsvToTable(CSV, DataSet.Tables.Add)
    End Sub

    ''' <summary>Converts CSV string to DataTable.</summary>
    ''' <param name="CSV">CSV string value to be converted to DataTable</param>
    ''' <param name="Table">
    ''' .NET DataTable to receive CSV data.
    ''' The data is merged (added) on adapter <see cref="CsvAdapter.DataMode"/>.
    ''' </param>
    Public Overloads Sub CsvToTable(ByVal CSV As String, ByRef Table As DataTable)
        ' Same prefix the regex expects, so automatic names are found again on a later merge.
        Const ColumnName As String = "Column"
        'Get CSV string data to StringReader
        ' - convert string to stream
        Dim Str As New StringReader(CSV)
        Dim TotalLine As Double = 0

        Dim ProgressMaximum, CurrLine As Double
        eaProgressChanged.Minimum = 0
        eaProgressChanged.Maximum = 0
        eaProgressChanged.Value = 0

        ' First pass only counts lines for the progress maximum. A StringReader cannot rewind, so
        ' a new one is opened afterwards.
        Try
            ' ReadLine splits at CR, LF or CRLF before fields are parsed; an enclosed field that
            ' holds a line break is joined again by JoinOpenField.
            While Str.ReadLine() IsNot Nothing
                eaProgressChanged.Maximum += 1
            End While
        Finally
            If Str IsNot Nothing Then Str.Close()
        End Try
        Str = New StringReader(CSV)
        ' The maximum counts every line, including types and header lines, so Value reaches it
        ' after the last data line.
        ProgressMaximum = eaProgressChanged.Maximum
        RaiseEvent MessageInvoked(Me, New MessageInvokedEventArgs("Start decode", MessageTypes.Beginn))
        RaiseEvent ProgressChanged(Me, eaProgressChanged)
        Try
            Dim NextLine As String = Str.ReadLine
            Dim LineNo As Integer = 0
            Dim FirstRow As List(Of String)
            Dim NotProcessedData As Boolean = True

            ' The first line fixes ColumnCount, whether it holds types, headers or data. Every
            ' data line must have exactly this many fields.
            FirstRow = GetFields(NextLine)
            LineNo += JoinOpenField(NextLine, Str)
            TotalLine = LineNo
            Dim ColumnCount As Integer = FirstRow.Count
            Dim Types(ColumnCount - 1) As Type
            Dim Headers(ColumnCount - 1) As String
            Dim ColumnIndexes(ColumnCount - 1) As Integer

            If DataMode = CsvDataModes.TypesAndData _
            Or DataMode = CsvDataModes.TypesAndHeader _
            Or DataMode = CsvDataModes.TypesAndHeaderAndData _
            Or DataMode = CsvDataModes.TypesOnly Then
                'Define data types
                Dim i As Integer = 0
                For Each CurrCell As String In FirstRow
                    ' Each cell must be a type name Type.GetType resolves, as written by the
                    ' encoder from DataType.ToString, e.g. System.Int32.
                    Types(i) = Type.GetType(CurrCell)
                    i += 1
                Next
                'Get row's
                LineNo += 1
                ' The types line is consumed. FirstRow now holds the header or first data line.
                NextLine = Str.ReadLine
                FirstRow = GetFields(NextLine)
                'Progress indicator
                TotalLine += 1
                CurrLine = TotalLine
                eaProgressChanged.Minimum = 0
                eaProgressChanged.Maximum = ProgressMaximum
                eaProgressChanged.Value = CurrLine
                'Invoke event 
                RaiseEvent ProgressChanged(Me, eaProgressChanged)
            Else
                ' Without a types line, every new column is typed Object.
                Dim TempType As Type = Type.GetType("System.Object")
                For i As Integer = 0 To ColumnCount - 1
                    Types(i) = TempType
                Next
            End If

            If DataMode = CsvDataModes.HeaderAndData _
            Or DataMode = CsvDataModes.HeaderOnly _
            Or DataMode = CsvDataModes.TypesAndHeader _
            Or DataMode = CsvDataModes.TypesAndHeaderAndData Then
                'Define header titles
                Dim i As Integer = 0
                For Each CurrCell As String In FirstRow
                    Headers(i) = CurrCell
                    i += 1
                Next
                'Get row's
                LineNo += 1
                NextLine = Str.ReadLine
                FirstRow = GetFields(NextLine)
                'Progress indicator
                TotalLine += 1
                CurrLine = TotalLine
                eaProgressChanged.Minimum = 0
                eaProgressChanged.Maximum = ProgressMaximum
                eaProgressChanged.Value = CurrLine
                'Invoke event 
                RaiseEvent ProgressChanged(Me, eaProgressChanged)
            Else 'Create titles manualy
                ' Automatic names continue after the highest existing ColumnN. Columns Column0 and
                ' Column3 give Column4, Column5. An empty table gives Column0, Column1.
                Dim MinNumericColumn As Integer = GetMinNumStandardColumnName(Table)
                For i As Integer = 0 To ColumnCount - 1
                    Headers(i) = ColumnName & MinNumericColumn.ToString
                    MinNumericColumn += 1
                Next
            End If
            'Create column order
            Select Case DataMode
                ' Columns are matched by position here. If the existing column at that position
                ' has the same type, its name replaces the CSV header. Otherwise a new column is
                ' added under the CSV header.
                Case CsvDataModes.TypesAndHeaderAndData
                    Dim TableColCount As Integer = Table.Columns.Count
                    For i As Integer = 0 To ColumnCount - 1
                        If i >= TableColCount Then
                            Table.Columns.Add(Headers(i), Types(i)) 'Add new column on Table
                        Else
                            If Table.Columns(i).DataType IsNot Types(i) Then
                                Table.Columns.Add(Headers(i), Types(i)) 'Add new column on Table
                            Else
                                Headers(i) = Table.Columns(i).ColumnName
                            End If
                        End If
                        ' ColumnIndexes maps the CSV field index to the table column index that
                        ' receives it.
                        ColumnIndexes(i) = Table.Columns.IndexOf(Headers(i)) 'Set new column's index
                    Next
                ' Columns are matched by name here. An existing column of the same name is reused
                ' whatever its type, and the field text is converted when assigned to the row.
                Case Else
                    For i As Integer = 0 To ColumnCount - 1
                        If Not Table.Columns.Contains(Headers(i)) Then
                            Table.Columns.Add(Headers(i), Types(i))
                        End If
                        ColumnIndexes(i) = Table.Columns.IndexOf(Headers(i))
                    Next
            End Select

            'Get DataRows
            If DataMode = CsvDataModes.DataOnly _
            Or DataMode = CsvDataModes.HeaderAndData _
            Or DataMode = CsvDataModes.TypesAndData _
            Or DataMode = CsvDataModes.TypesAndHeaderAndData Then
                Do Until NextLine Is Nothing
                    GetFields(NextLine)
                    LineNo += JoinOpenField(NextLine, Str)
                    TotalLine = LineNo

                    ' A short or long line aborts the whole decode. Rows already added to Table
                    ' stay there.
                    If CurrFields.Count = ColumnCount Then
                        Dim tRow As DataRow = Table.NewRow
                        For i As Integer = 0 To CurrFields.Count - 1
                            ' Fields are assigned as strings, and an empty field stays an empty
                            ' string rather than DBNull, except in a value-typed column, where it
                            ' is DBNull as the encoder writes it.
                            If CurrFields(i).Length = 0 AndAlso Table.Columns(ColumnIndexes(i)).DataType.IsValueType Then
                                tRow(ColumnIndexes(i)) = DBNull.Value
                            Else
                                tRow(ColumnIndexes(i)) = CurrFields(i)
                            End If
                        Next
                        Table.Rows.Add(tRow)
                    Else 'If while parsing CSV data column count is different from first row of data
                        ' LineNo is the zero-based line index in the CSV text, counting any types
                        ' and header lines. The second argument is the expected field count.
                        Throw New CsvDataOutOfRangeException(LineNo, ColumnCount)
                    End If

                    LineNo += 1
                    ' Reading ahead lets the loop test end of input at its top.
                    NextLine = Str.ReadLine 'So we can skip update at end of Loop. Goes one step ahead.

                    TotalLine += 1
                    CurrLine = TotalLine
                    eaProgressChanged.Minimum = 0
                    eaProgressChanged.Maximum = ProgressMaximum
                    eaProgressChanged.Value = CurrLine
                    'Invoke event 
                    RaiseEvent ProgressChanged(Me, eaProgressChanged)
                Loop
            End If

            Str.Close()
            RaiseEvent MessageInvoked(Me, New MessageInvokedEventArgs("End decode", MessageTypes.Complete))
        Catch ex As Exception
            If Str IsNot Nothing Then Str.Close()
            ' Listeners get the error message before the exception reaches the caller.
            RaiseEvent MessageInvoked(Me, New MessageInvokedEventArgs("Decode error", MessageTypes.Err))
            Throw ex
        End Try
    End Sub
#End Region

#Region ".NET DataTable 2 CSV"
    ''' <summary>Encodes DataTable to CSV string.</summary>
    ''' <param name="Table">DataTable to be encoded to CSV string</param>
    ''' <returns>.NET DataTable encoded CSV string</returns>
    Public Overloads Function TableToCSV(ByRef Table As DataTable) As String
        Return TableToCSV(Table, Table.Select)
    End Function

    ''' <summary>Encodes DataTable to CSV string.</summary>
    ''' <param name="Table">DataTable to be encoded to CSV string</param>
    ''' <param name="filterExpression">
    ''' An expression used to filter which rows are included.
    ''' See <see cref="DataTable.Select(String)"/>
    ''' </param>
    ''' <returns>.NET DataTable encoded CSV string</returns>
    Public Overloads Function TableToCSV(ByRef Table As DataTable, ByVal filterExpression As String) As String
        Return TableToCSV(Table, Table.Select(filterExpression))
    End Function

    ''' <summary>Encodes DataTable to CSV string.</summary>
    ''' <param name="Table">DataTable to be encoded to CSV string</param>
    ''' <param name="filterExpression">
    ''' An expression used to filter which rows are included.
    ''' See <see cref="DataTable.Select(String)"/>
    ''' </param>
    ''' <param name="sort">
    ''' A string specifying the order and the column to sort by.
    ''' See <see cref="DataTable.Select(String, String)"/>
    ''' </param>
    ''' <returns>.NET DataTable encoded CSV string</returns>
    Public Overloads Function TableToCSV(ByRef Table As DataTable, ByVal filterExpression As String, ByVal sort As String) As String
        Return TableToCSV(Table, Table.Select(filterExpression, sort))
    End Function

    ''' <summary>Encodes DataTable to CSV string.</summary>
    ''' <param name="Table">DataTable to be encoded to CSV string</param>
    ''' <param name="filterExpression">
    ''' An expression used to filter which rows are included.
    ''' See <see cref="DataTable.Select(String)"/>
    ''' </param>
    ''' <param name="sort">
    ''' A string specifying the order and the column to sort by.
    ''' See <see cref="DataTable.Select(String, String)"/>
    ''' </param>
    ''' <param name="recordStates">
    ''' The state of the data rows in the table included.
    ''' See <see cref="DataTable.Select(String, String, DataViewRowState)"/>
    ''' </param>
    ''' <returns>.NET DataTable encoded CSV string</returns>
    Public Overloads Function TableToCSV(ByRef Table As DataTable, ByVal filterExpression As String, ByVal sort As String, ByVal recordStates As DataViewRowState) As String
        Return TableToCSV(Table, Table.Select(filterExpression, sort, recordStates))
    End Function

    ''' <summary>
    ''' Types and headers come from all of Table.Columns in order. Data comes only from the given
    ''' Rows.
    ''' </summary>
    Private Overloads Function TableToCSV(ByRef Table As DataTable, ByRef Rows As DataRow()) As String
        Dim TotalLine As Double
        Dim CurrLine As Double = 0
        TotalLine = 0
        ' Progress maximum is one per types line, one per header line and one per selected row.
        ' TypesAndHeaderAndData with 10 rows gives 12.
        If iDataMode = CsvDataModes.TypesAndData _
        Or iDataMode = CsvDataModes.TypesAndHeader _
        Or iDataMode = CsvDataModes.TypesAndHeaderAndData _
        Or iDataMode = CsvDataModes.TypesOnly Then
            TotalLine += 1
        End If
        If iDataMode = CsvDataModes.HeaderAndData _
        Or iDataMode = CsvDataModes.HeaderOnly _
        Or iDataMode = CsvDataModes.TypesAndHeader _
        Or iDataMode = CsvDataModes.TypesAndHeaderAndData Then
            TotalLine += 1
        End If
        If iDataMode = CsvDataModes.DataOnly _
        Or iDataMode = CsvDataModes.HeaderAndData _
        Or iDataMode = CsvDataModes.TypesAndData _
        Or iDataMode = CsvDataModes.TypesAndHeaderAndData Then
            TotalLine += Rows.Length
        End If

        eaProgressChanged.Minimum = 0
        eaProgressChanged.Maximum = TotalLine
        eaProgressChanged.Value = CurrLine
        RaiseEvent MessageInvoked(Me, New MessageInvokedEventArgs("Start encode", MessageTypes.Beginn))
        RaiseEvent ProgressChanged(Me, eaProgressChanged)

        Dim sbText As New StringBuilder

        'Get Types
        If iDataMode = CsvDataModes.TypesAndData _
        Or iDataMode = CsvDataModes.TypesAndHeader _
        Or iDataMode = CsvDataModes.TypesAndHeaderAndData _
        Or iDataMode = CsvDataModes.TypesOnly Then
            For Each column As DataColumn In Table.Columns
                ' A value is enclosed only if it holds the delimiter or enclosing char. Type names
                ' hold no enclosing chars to double.
                If (column.DataType.ToString.IndexOf(cDelimiter) <> -1) _
                    Or (column.DataType.ToString.IndexOf(cEnclosingChar) <> -1) Then
                    sbText.Append(cEnclosingChar)
                    sbText.Append(column.DataType.ToString)
                    sbText.Append(cEnclosingChar)
                    sbText.Append(cDelimiter)
                Else
                    sbText.Append(column.DataType.ToString)
                    sbText.Append(cDelimiter)
                End If
            Next
            ' Drops the delimiter appended after the last column.
            sbText.Remove(sbText.Length - 1, 1)
            sbText.Append(EndOfLine)
            CurrLine += 1
            eaProgressChanged.Minimum = 0
            eaProgressChanged.Maximum = TotalLine
            eaProgressChanged.Value = CurrLine
            RaiseEvent ProgressChanged(Me, eaProgressChanged)
        End If

        'Get GetHeader
        If iDataMode = CsvDataModes.HeaderAndData _
        Or iDataMode = CsvDataModes.HeaderOnly _
        Or iDataMode = CsvDataModes.TypesAndHeader _
        Or iDataMode = CsvDataModes.TypesAndHeaderAndData Then
            For Each column As DataColumn In Table.Columns
                If (column.ColumnName.IndexOf(cDelimiter) <> -1) _
                    Or (column.ColumnName.IndexOf(cEnclosingChar) <> -1) Then
                    sbText.Append(cEnclosingChar)
                    sbText.Append(column.ColumnName.Replace(cEnclosingChar, cEnclosingChar & cEnclosingChar))
                    sbText.Append(cEnclosingChar)
                    sbText.Append(cDelimiter)
                Else
                    sbText.Append(column.ColumnName)
                    sbText.Append(cDelimiter)
                End If
            Next
            sbText.Remove(sbText.Length - 1, 1)
            sbText.Append(EndOfLine)
            CurrLine += 1
            eaProgressChanged.Minimum = 0
            eaProgressChanged.Maximum = TotalLine
            eaProgressChanged.Value = CurrLine
            RaiseEvent ProgressChanged(Me, eaProgressChanged)
        End If

        If iDataMode = CsvDataModes.DataOnly _
        Or iDataMode = CsvDataModes.HeaderAndData _
        Or iDataMode = CsvDataModes.TypesAndData _
        Or iDataMode = CsvDataModes.TypesAndHeaderAndData Then
            Dim sglType As Type = Type.GetType("System.String")
            For Each slcRow As DataRow In Rows
                Dim slcCell As String
                For i As Integer = 0 To Table.Columns.Count - 1
                    slcCell = ""
                    ' DBNull is written as an empty, unenclosed field.
                    If Not IsDBNull(slcRow.Item(i)) Then slcCell = CType(slcRow.Item(i), String)
                    ' An enclosed cell doubles its enclosing chars, so the decoder reads them back.
                    If (slcCell.IndexOf(cDelimiter) <> -1) _
                        Or (slcCell.IndexOf(cEnclosingChar) <> -1) _
                        Or (slcCell.IndexOfAny(New Char() {ControlChars.Cr, ControlChars.Lf}) <> -1) _
                        Or (bForceStringEnclosing And slcRow.Item(i).GetType Is sglType) Then
                        slcCell = cEnclosingChar & slcCell.Replace(cEnclosingChar, cEnclosingChar & cEnclosingChar) & cEnclosingChar
                    End If
                    sbText.Append(slcCell)
                    sbText.Append(cDelimiter)
                Next
                sbText.Remove(sbText.Length - 1, 1)
                sbText.Append(EndOfLine)
                CurrLine += 1
                eaProgressChanged.Minimum = 0
                eaProgressChanged.Maximum = TotalLine
                eaProgressChanged.Value = CurrLine
                RaiseEvent ProgressChanged(Me, eaProgressChanged)
            Next
        End If

        ' Removes the final line ending so the output has no trailing line break. Output exactly
        ' one line ending long keeps it.
        If sbText.Length > EndOfLine.Length Then sbText.Remove(sbText.Length - EndOfLine.Length, EndOfLine.Length)
        RaiseEvent MessageInvoked(Me, New MessageInvokedEventArgs("End encode", MessageTypes.Complete))
        Return sbText.ToString
    End Function

    Private Function GetMinNumStandardColumnName(ByRef Table As DataTable) As Integer
        Dim MaxStandardColumn As Integer = -1
        For Each column As DataColumn In Table.Columns
            If rgeColName.IsMatch(column.ColumnName) Then
                Dim tryColumn As Integer = CInt(rgeColName.Matches(column.ColumnName).Item(0).Value)
                If tryColumn > MaxStandardColumn Then MaxStandardColumn = tryColumn
            End If
        Next
        ' Returns 0 when no column has a ColumnN name.
        Return MaxStandardColumn + 1
    End Function
#End Region

    ''' <summary>Encodes String to as string-list that represent columns</summary>
    ''' <param name="FieldString">String to be encoded and parsed to string-list of columns</param>
    ''' <returns>String-List of columns from CSV string data</returns>
    Private Function GetFields(ByVal FieldString As String) As List(Of String)
        Dim J As Integer
        Dim CurrChar As Char

        ' Returns the shared CurrFields list, which the next call clears. Callers must read the
        ' result before parsing another line.
        CurrFields.Clear()
        bOpenField = False
        Dim Str As StringBuilder = Bldr
        Str.Remove(0, Str.Length)
        Str.Append(FieldString)
        Do
            J = -1
            ' From the second field on, the remainder starts with the delimiter left by the
            ' previous field, so that char is dropped first.
            If Str.Length > 0 And CurrFields.Count > 0 Then Str.Remove(0, 1)
            CurrChar = cDelimiter
            ' An empty remainder adds one empty field. A null or empty line therefore gives one
            ' empty field, and a trailing delimiter gives a trailing empty field, e.g. "a," gives
            ' a and an empty field.
            If Str.Length = 0 Then
                CurrFields.Add("")
                Exit Do
            End If
            ' The opening enclosing char is dropped, and the closing one is dropped when found. An
            ' enclosed field that never closes takes the rest of the line and sets bOpenField.
            If Str(0) = cEnclosingChar Then
                CurrChar = cEnclosingChar
                Str.Remove(0, 1)
            End If
            Do
                J += 1
                If J >= Str.Length Then
                    bOpenField = (CurrChar = cEnclosingChar)
                    Exit Do
                End If
                ' Inside an enclosed field a doubled enclosing char stands for one, and an
                ' enclosing char ends the field only when a delimiter or the end of the line
                ' follows it. Elsewhere it is kept as text, so "a"b",c gives a"b and c.
                If Str(J) = CurrChar Then
                    If CurrChar <> cEnclosingChar Then
                        Exit Do
                    ElseIf J + 1 < Str.Length Then
                        If Str(J + 1) = cEnclosingChar Then
                            Str.Remove(J, 1)
                        ElseIf Str(J + 1) <> cDelimiter Then
                            Continue Do
                        Else
                            Str.Remove(J, 1)
                            Exit Do
                        End If
                    Else
                        Str.Remove(J, 1)
                        Exit Do
                    End If
                End If
            Loop
            ' J is the length of the field text. The remainder keeps the following delimiter,
            ' which is removed on the next pass.
            CurrFields.Add(Str.ToString(0, J))
            Str.Remove(0, J)
        Loop While Str.Length > 0
        Return CurrFields
    End Function

    ''' <summary>
    ''' While the line last parsed ends inside an enclosed field, that field holds a line break: the
    ''' next line of Reader is joined on with EndOfLine and the whole is parsed again.
    ''' </summary>
    ''' <returns>How many lines were joined</returns>
    Private Function JoinOpenField(ByRef Line As String, ByVal Reader As StringReader) As Integer
        Dim Joined As Integer = 0
        Do While bOpenField AndAlso Reader.Peek <> -1
            Line &= EndOfLine & Reader.ReadLine
            GetFields(Line)
            Joined += 1
        Loop
        Return Joined
    End Function

End Class

''' <summary>Invalid record/cell value error exception message while parsing CSV data records</summary>
''' <remarks>If exception is thrown while parsing row/record data by Adapter</remarks>
Public Class CsvDataOutOfRangeException
    Inherits ArgumentOutOfRangeException

    Private iLine As Integer
    Private iColumn As Integer

    ''' <summary>Creates new instance of CsvDataOutOfRangeException with specified data row and column position.</summary>
    ''' <param name="Line">Line/row of data record parse error</param>
    ''' <param name="Column">Column position of data record parse error</param>
    Public Sub New(ByVal Line As Integer, ByVal Column As Integer)
        MyBase.New("CSV", "CSV data record nr. " & Line.ToString & " has differrent count of columns as specified in header. Ocured on Column " & Column.ToString)
        iLine = Line
        iColumn = Column
    End Sub

    ''' <summary>Line/row of data record parse error that threw exception</summary>
    Public ReadOnly Property AtLine() As Integer
        Get
            ' Zero-based line index within the decoded CSV text.
            Return iLine
        End Get
    End Property

    ''' <summary>Column position of data record parse error</summary>
    Public ReadOnly Property AtColumn() As Integer
        Get
            ' Holds the field count expected from the first line.
            Return iColumn
        End Get
    End Property
End Class

''' <summary>CSV Data-Mode</summary>
''' <remarks>
''' With data modes DataOnly, HeaderAndData, TypesAndData, and TypesAndHeaderAndData 
''' on decode the .NET DataTable is merged with existing data - but data must have 
''' same datatype for columns with same column name, otherwise exception is thrown.
''' </remarks>
Public Enum CsvDataModes
    ''' <summary>Casting/interpreting only data records</summary>
    DataOnly
    ''' <summary>Adding original properities; CSV is not converted back to exactect table</summary>
    HeaderAndData
    ''' <summary>Adding original properities; CSV is converted back to exactect table</summary>
    TypesAndHeaderAndData
    ''' <summary>Adding data types and data records</summary>
    TypesAndData
    ''' <summary>Adding data types defined in .NET DataTable</summary>
    TypesOnly
    ''' <summary>Adding column names (headers) defined in .NET DataTable</summary>
    HeaderOnly
    ''' <summary>Adding column names (headers) and datatypes defined in .NET DataTable</summary>
    TypesAndHeader
End Enum
