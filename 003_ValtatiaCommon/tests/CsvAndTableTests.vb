Imports Valtatia.Common.Data
Imports Valtatia.Common.Formatting

''' <summary>
''' Prime is declared first, so it has the value 0 and is the default of an unset Grade. The
''' bad-cell test relies on this when an unreadable or missing grade leaves Prime.
''' </summary>
Public Enum CarcassGrade
    Prime
    Choice
End Enum

''' <summary>
''' CsvColumn renames Number's column to "Carcass No", and the other properties keep their own
''' names, as the header check below shows. Killed is nullable so that an empty cell can read back
''' as Nothing.
''' </summary>
Public Class CarcassRow
    <CsvColumn("Carcass No")>
    Public Property Number As Integer
    Public Property Description As String
    Public Property Weight As Decimal
    Public Property Grade As CarcassGrade
    Public Property Killed As Date?
End Class

''' <summary>
''' Label is read-only and computed, and Grade is a nullable enum.
''' ReadOnlyAndNullableEnumMembersReadBack checks that the reader restores Grade with a model shaped
''' like this.
''' </summary>
Public Class CarcassTag
    Public Property Grade As CarcassGrade?
    Public ReadOnly Property Label As String
        Get
            Return "Grade " & Grade.ToString()
        End Get
    End Property
End Class

Public Class CsvImportExportTests
    Implements IDisposable

    ''' <summary>
    ''' A new GUID in the name gives every test instance its own temporary file, so tests never
    ''' share one. Dispose deletes it after each test.
    ''' </summary>
    Private ReadOnly m_strFile As String = Path.Combine(Path.GetTempPath(), "ValtatiaCommonTests_" & Guid.NewGuid().ToString("N") & ".csv")

    Public Sub Dispose() Implements IDisposable.Dispose
        If File.Exists(m_strFile) Then File.Delete(m_strFile)
    End Sub

    Private Shared Function SampleRows() As List(Of CarcassRow)
        ' The first description holds a comma, doubled quotes and a CRLF, so the writer must quote
        ' the field and the reader must keep a line break inside it. The second row covers an
        ' empty string and a Nothing date. Each call builds new objects, so expected and written
        ' rows are separate.
        Return New List(Of CarcassRow) From {
            New CarcassRow With {.Number = 101, .Description = "Side, ""left""" & vbCrLf & "hind", .Weight = 123.45D, .Grade = CarcassGrade.Choice, .Killed = New Date(2026, 3, 1)},
            New CarcassRow With {.Number = 102, .Description = "", .Weight = 98D, .Grade = CarcassGrade.Prime, .Killed = Nothing}
        }
    End Function

    ''' <summary>
    ''' Rows are compared by position, so the round trip must keep row order as well as every value.
    ''' </summary>
    Private Shared Sub AssertSameRows(ByVal lstExpected As List(Of CarcassRow), ByVal lstActual As List(Of CarcassRow))
        Assert.Equal(lstExpected.Count, lstActual.Count)
        For intIndex = 0 To lstExpected.Count - 1
            Assert.Equal(lstExpected(intIndex).Number, lstActual(intIndex).Number)
            Assert.Equal(lstExpected(intIndex).Description, lstActual(intIndex).Description)
            Assert.Equal(lstExpected(intIndex).Weight, lstActual(intIndex).Weight)
            Assert.Equal(lstExpected(intIndex).Grade, lstActual(intIndex).Grade)
            Assert.Equal(lstExpected(intIndex).Killed, lstActual(intIndex).Killed)
        Next
    End Sub

    <Fact>
    Public Sub ModelRoundTripsThroughAFile()
        CsvImportExport.WriteDataModelToFile(SampleRows(), m_strFile, True)

        ' Splitting on both CR and LF and taking element 0 gives the header line alone, whichever
        ' line ending the writer uses.
        Dim strHeader = File.ReadAllText(m_strFile).Split({vbCr, vbLf}, StringSplitOptions.None)(0)
        ' The names are sorted before the comparison, so the writer may emit columns in any order.
        ' The attribute name must still replace Number.
        Assert.Equal({"Carcass No", "Description", "Grade", "Killed", "Weight"}, strHeader.Split(","c).OrderBy(Function(s) s).ToArray())
        AssertSameRows(SampleRows(), CsvImportExport.ReadDataModelFromFile(Of CarcassRow)(m_strFile, True))
    End Sub

    <Fact>
    Public Async Function ModelRoundTripsThroughAFileAsync() As Task
        Await CsvImportExport.WriteDataModelToFileAsync(SampleRows(), m_strFile, True)

        AssertSameRows(SampleRows(), Await CsvImportExport.ReadDataModelFromFileAsync(Of CarcassRow)(m_strFile, True))
    End Function

    <Fact>
    Public Async Function TableRoundTripsThroughAStreamAsync() As Task
        Dim dtSource As New DataTable()
        dtSource.Columns.Add("Code", GetType(String))
        dtSource.Columns.Add("Qty", GetType(Integer))
        dtSource.Rows.Add("A,1", 5)
        dtSource.Rows.Add("B" & vbLf & "2", DBNull.Value)

        Dim msOut As New MemoryStream()
        Await CsvImportExport.WriteDataTableToStreamAsync(dtSource, msOut, True)
        ' The written bytes are copied into a new MemoryStream, because msOut's position is left
        ' at its end after writing and reading has to start at 0.
        Dim dtRead = Await CsvImportExport.ReadDataTableFromStreamAsync(New MemoryStream(msOut.ToArray()), True)

        Assert.Equal({"Code", "Qty"}, dtRead.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray())
        ' Every cell reads back as text, so the integer 5 becomes "5" and the reader infers no
        ' column types.
        Assert.Equal({"A,1", "5"}, dtRead.Rows(0).ItemArray)
        ' An empty cell reads back as an empty string.
        Assert.Equal({"B" & vbLf & "2", ""}, dtRead.Rows(1).ItemArray)
        ' Writing the read-back table gives the same text as writing the source, so DBNull and an
        ' empty string are written the same way.
        Assert.Equal(CsvImportExport.WriteDataTableToString(dtSource, True), CsvImportExport.WriteDataTableToString(dtRead, True))
    End Function

    <Fact>
    Public Async Function ReadOnlyAndNullableEnumMembersReadBack() As Task
        Dim strCsv = CsvImportExport.WriteDataModelToString(New List(Of CarcassTag) From {New CarcassTag With {.Grade = CarcassGrade.Choice}}, True)

        Assert.Equal(CarcassGrade.Choice, CsvImportExport.ReadDataModelFromString(Of CarcassTag)(strCsv, True).Single().Grade)
        ' The same CSV text goes through the async stream reader as UTF-8 bytes, so the string
        ' reader and the stream reader are both checked.
        Dim lstRows = Await CsvImportExport.ReadDataModelFromStreamAsync(Of CarcassTag)(New MemoryStream(Text.Encoding.UTF8.GetBytes(strCsv)), True)
        Assert.Equal(CarcassGrade.Choice, lstRows.Single().Grade)
    End Function

    <Fact>
    Public Sub BadCellsKeepTheDefaultAndTheRestOfTheRowIsRead()
        ' The columns are out of class order, one matches no member, and the last row has a single
        ' cell. This checks that cells are matched by header name and that short rows are
        ' accepted.
        Dim strCsv = "Weight,Carcass No,Unknown,Grade" & vbLf &
                     "heavy,7,x,choice" & vbLf &
                     "12.5,eight,y,Nonsense" & vbLf &
                     "3"

        Dim lstRows = CsvImportExport.ReadDataModelFromString(Of CarcassRow)(strCsv, True)

        Assert.Equal(3, lstRows.Count)
        ' "heavy" is unreadable and leaves 0, "12.5" parses, and the third row's only cell, under
        ' Weight, gives 3.
        Assert.Equal({0D, 12.5D, 3D}, lstRows.Select(Function(r) r.Weight).ToArray())
        ' "eight" fails to parse and the third row has no Number cell, so both keep 0.
        Assert.Equal({7, 0, 0}, lstRows.Select(Function(r) r.Number).ToArray())
        ' "choice" matches Choice, so enum parsing ignores case. "Nonsense" and the missing cell
        ' both leave Prime.
        Assert.Equal({CarcassGrade.Choice, CarcassGrade.Prime, CarcassGrade.Prime}, lstRows.Select(Function(r) r.Grade).ToArray())
    End Sub

End Class

Public Class StringTableFormatterTests

    <Fact>
    Public Sub TableIsFramedAndPadded()
        Dim stf As New StringTableFormatter()

        ' The arguments are header, body rows, footer and a right-align flag for each column. Only
        ' the Kg column is right-aligned.
        Dim strTable = stf.FormatStringTable({"Item", "Kg"}, {New String() {"Beef", "12.5"}, New String() {"Lamb chops", "3"}}, {"Total", "15.5"}, {False, True})

        ' Each column is as wide as its longest cell plus one space on each side: "Lamb chops" is
        ' 10 characters, giving 12 dashes, and "12.5" is 4, giving 6. Rules frame the header and
        ' the footer, and the text ends with a newline.
        Assert.Equal(String.Join(Environment.NewLine, {
            "+------------+------+",
            "| Item       |   Kg |",
            "+------------+------+",
            "| Beef       | 12.5 |",
            "| Lamb chops |    3 |",
            "+------------+------+",
            "| Total      | 15.5 |",
            "+------------+------+",
            ""}), strTable)
    End Sub

    <Fact>
    Public Sub UnicodeFrameAndShortRows()
        Dim stf As New StringTableFormatter() With {.UseUnicode = True}

        ' With a Nothing header and footer no separator rules are drawn. The short row "ccc" gets
        ' a blank padded second cell.
        Dim strTable = stf.FormatStringTable(Nothing, {New String() {"a", "bb"}, New String() {"ccc"}}, Nothing, {False, False})

        ' The widths are 3+2=5 and 2+2=4. Double lines form the outer frame and a single line
        ' divides the columns.
        Assert.Equal(String.Join(Environment.NewLine, {
            "╔═════╤════╗",
            "║ a   │ bb ║",
            "║ ccc │    ║",
            "╚═════╧════╝",
            ""}), strTable)
    End Sub

End Class
