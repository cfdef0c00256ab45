' Renders rows of strings as a fixed-width text table with borders drawn in ASCII or box-drawing
' characters. FormatStringTable sizes each column to its widest cell across header, body and
' footer. It builds border rows as arrays of fill-character strings and sends every line through
' FormatStringTableRow with the RowFormat for that part of the table. Four RowFormat fields hold
' the character sets, and UseUnicode swaps them together.
Option Strict On
Option Explicit On

Imports System.Text


Namespace Formatting

    Public Class StringTableFormatter

#Region "Nested Types"

        ''' <summary>
        ''' Characters for one kind of line: the left edge, the text between columns, the right edge
        ''' and the padding character.
        ''' </summary>
        Private Structure RowFormat
            Public StartChars As String
            Public SeparatorChars As String
            Public EndChars As String
            Public FillChar As Char

            Public Sub New(ByVal startChars As String, ByVal separatorChars As String, ByVal endChars As String, ByVal fillChar As Char)
                ' Calling the default constructor first initialises every field before they are
                ' assigned.
                Me.New()
                Me.StartChars = startChars
                Me.SeparatorChars = separatorChars
                Me.EndChars = endChars
                Me.FillChar = fillChar
            End Sub
        End Structure

#End Region

#Region "Private Data"

        Private _useUnicode As Boolean = False

        ''' <summary>
        ''' The ASCII header, separator and footer formats are identical; only the Unicode set tells
        ''' them apart.
        ''' </summary>
        Private _headerFormat As New RowFormat("+-", "-+-", "-+", "-"c)
        Private _separatorFormat As New RowFormat("+-", "-+-", "-+", "-"c)
        Private _bodyFormat As New RowFormat("| ", " | ", " |", " "c)
        Private _footerFormat As New RowFormat("+-", "-+-", "-+", "-"c)

#End Region

#Region "Constructor"

        Public Sub New()

        End Sub

#End Region

#Region "Public Properties"

        Public Property UseUnicode() As Boolean
            Get
                Return _useUnicode
            End Get
            Set(ByVal value As Boolean)
                ' The formats are rebuilt only when the value actually changes.
                If _useUnicode <> value Then
                    _useUnicode = value
                    If _useUnicode Then
                        _headerFormat = New RowFormat("╔═", "═╤═", "═╗", "═"c)
                        _separatorFormat = New RowFormat("╟─", "─┼─", "─╢", "─"c)
                        _bodyFormat = New RowFormat("║ ", " │ ", " ║", " "c)
                        _footerFormat = New RowFormat("╚═", "═╧═", "═╝", "═"c)
                    Else
                        _headerFormat = New RowFormat("+-", "-+-", "-+", "-"c)
                        _separatorFormat = New RowFormat("+-", "-+-", "-+", "-"c)
                        _bodyFormat = New RowFormat("| ", " | ", " |", " "c)
                        _footerFormat = New RowFormat("+-", "-+-", "-+", "-"c)
                    End If
                End If
            End Set
        End Property

#End Region

#Region "Public Methods"

        ''' <summary>
        ''' Header and footer may be Nothing and are then omitted, and Nothing rows in body are
        ''' skipped. Body itself must not be Nothing and is enumerated three times, so it should
        ''' yield the same rows each time. alignRight needs an entry for every column.
        ''' </summary>
        Public Function FormatStringTable(ByVal header() As String, ByVal body As IEnumerable(Of String()), ByVal footer() As String, ByVal alignRight() As Boolean) As String
            Dim numColumns As Integer = 0

            Dim sb As New StringBuilder()

            If header IsNot Nothing Then
                numColumns = header.Length
            End If

            ' The column count is the longest of the header, any body row and the footer: a 2-cell
            ' header with a 3-cell row gives 3 columns.
            For Each r In body
                If r IsNot Nothing AndAlso r.Length > numColumns Then
                    numColumns = r.Length
                End If
            Next

            If footer IsNot Nothing AndAlso footer.Length > numColumns Then
                numColumns = footer.Length
            End If

            Dim colWidths(numColumns - 1) As Integer

            If header IsNot Nothing Then
                ' Each width is the longest non-null cell in that column, and absent or null cells
                ' count as 0. For example, header Id, Name and row 1, Alice give widths 2 and 5.
                For colIdx As Integer = 0 To Math.Min(numColumns, header.Length) - 1
                    If header(colIdx) IsNot Nothing AndAlso header(colIdx).Length > colWidths(colIdx) Then
                        colWidths(colIdx) = header(colIdx).Length
                    End If
                Next
            End If

            For Each r In body
                If r IsNot Nothing Then
                    For colIdx As Integer = 0 To Math.Min(numColumns, r.Length) - 1
                        If r(colIdx) IsNot Nothing AndAlso r(colIdx).Length > colWidths(colIdx) Then
                            colWidths(colIdx) = r(colIdx).Length
                        End If
                    Next
                End If
            Next

            If footer IsNot Nothing Then
                For colIdx As Integer = 0 To Math.Min(numColumns, footer.Length) - 1
                    If footer(colIdx) IsNot Nothing AndAlso footer(colIdx).Length > colWidths(colIdx) Then
                        colWidths(colIdx) = footer(colIdx).Length
                    End If
                Next
            End If

            ' Border rows are just cells of fill characters exactly the column width, so they pass
            ' through the same row formatter and line up with the text rows.
            Dim headerBorder() As String = BuildStringTableBorder(_headerFormat, colWidths)
            Dim separatorBorder() As String = BuildStringTableBorder(_separatorFormat, colWidths)
            Dim footerBorder() As String = BuildStringTableBorder(_footerFormat, colWidths)

            ' The top border is always drawn, even when there is no header.
            sb.AppendLine(FormatStringTableRow(headerBorder, colWidths, alignRight, _headerFormat))

            If header IsNot Nothing Then
                sb.AppendLine(FormatStringTableRow(header, colWidths, alignRight, _bodyFormat))
                ' The separator under the header appears only when a header exists; another
                ' separates body from footer.
                sb.AppendLine(FormatStringTableRow(separatorBorder, colWidths, alignRight, _separatorFormat))
            End If

            For Each r In body
                If r IsNot Nothing Then
                    sb.AppendLine(FormatStringTableRow(r, colWidths, alignRight, _bodyFormat))
                End If
            Next

            If footer IsNot Nothing Then
                sb.AppendLine(FormatStringTableRow(separatorBorder, colWidths, alignRight, _separatorFormat))
                sb.AppendLine(FormatStringTableRow(footer, colWidths, alignRight, _bodyFormat))
            End If

            sb.AppendLine(FormatStringTableRow(footerBorder, colWidths, alignRight, _footerFormat))

            Return sb.ToString()
        End Function

        ''' <summary>
        ''' One fill-character string per column, each as long as that column.
        ''' </summary>
        Private Shared Function BuildStringTableBorder(ByVal format As RowFormat, ByVal widths() As Integer) As String()

            Dim result = New List(Of String)

            For colIdx As Integer = 0 To widths.Length - 1
                result.Add(New String(format.FillChar, widths(colIdx)))
            Next

            Return result.ToArray()
        End Function

        Private Shared Function FormatStringTableRow(ByVal row() As String, ByVal colWidths() As Integer, ByVal alignRight() As Boolean, ByVal format As RowFormat) As String
            Dim result As New StringBuilder()

            result.Append(format.StartChars)

            ' Cells are padded with the format's fill character to the column width, so widths 2
            ' and 5 with Id, Name give "| Id | Name  |". Missing or null cells become pure fill,
            ' and separators go only between columns.
            For colIdx As Integer = 0 To colWidths.Length - 1
                If row.Length > colIdx AndAlso row(colIdx) IsNot Nothing Then
                    If alignRight(colIdx) Then
                        ' PadLeft and PadRight never truncate, and the computed widths already fit
                        ' every cell.
                        result.Append(row(colIdx).PadLeft(colWidths(colIdx), format.FillChar))
                    Else
                        result.Append(row(colIdx).PadRight(colWidths(colIdx), format.FillChar))
                    End If
                Else
                    result.Append(New String(format.FillChar, colWidths(colIdx)))
                End If
                If colIdx < colWidths.Length - 1 Then
                    result.Append(format.SeparatorChars)
                End If
            Next

            result.Append(format.EndChars)

            Return result.ToString()

        End Function
#End Region

    End Class


End Namespace
