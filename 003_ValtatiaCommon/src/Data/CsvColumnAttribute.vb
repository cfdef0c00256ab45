Namespace Data

    ''' <summary>
    ''' Names the CSV column of a public field or property, in place of the member name, when
    ''' CsvImportExport writes or reads a data model.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Field Or AttributeTargets.Property, AllowMultiple:=False)>
    Public Class CsvColumnAttribute
        Inherits Attribute

        Public Sub New(ByVal strColumnName As String)
            ColumnName = strColumnName
        End Sub

        Public ReadOnly Property ColumnName As String

    End Class

End Namespace
