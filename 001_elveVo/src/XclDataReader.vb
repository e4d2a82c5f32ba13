Imports System.IO
Imports ExcelDataReader

''' <summary>
''' Reads one sheet of an Excel workbook (.xls or .xlsx) into a DataTable: the sheet's first row
''' gives the column names, with "." shown as "#" as the Excel drivers named them; each further
''' row that is not blank becomes one row, in sheet order.
''' </summary>
Public Class XclDataReader

    Public Property FileName As String

    ''' <summary>The sheet of that name; "" reads the first sheet.</summary>
    Public Function ReadDataFile(sheet As String) As DataTable
        Using stream As FileStream = File.Open(FileName, FileMode.Open, FileAccess.Read)
            Using reader As IExcelDataReader = ExcelReaderFactory.CreateReader(stream)
                While sheet <> "" AndAlso reader.Name <> sheet
                    If Not reader.NextResult() Then Throw New ArgumentException("A folha <" & sheet & "> não existe em " & FileName & ".")
                End While
                Dim dt As New DataTable(reader.Name)
                If Not reader.Read() Then Return dt
                For i As Integer = 0 To reader.FieldCount - 1
                    dt.Columns.Add(Convert.ToString(reader.GetValue(i)).Replace(".", "#"), GetType(Object))
                Next
                While reader.Read()
                    Dim valores(dt.Columns.Count - 1) As Object
                    For i As Integer = 0 To Math.Min(reader.FieldCount, valores.Length) - 1
                        valores(i) = reader.GetValue(i)
                    Next
                    If valores.Any(Function(v) Not String.IsNullOrWhiteSpace(Convert.ToString(v))) Then dt.Rows.Add(valores)
                End While
                Return dt
            End Using
        End Using
    End Function

End Class
