Imports System.IO
Imports ExcelDataReader

''' <summary>
''' Reads one sheet of an Excel workbook (.xls or .xlsx) into a DataTable, as the Excel drivers did:
''' the sheet's first row gives the column names, with "." shown as "#"; each further row that is
''' not blank becomes one row, in sheet order; a column whose cells all hold one type (number,
''' date, text) is of that type.
''' </summary>
Public Class XclDataReader

    Public Property FileName As String

    ''' <summary>The sheet of that name; "" reads the first sheet.</summary>
    Public Function ReadDataFile(sheet As String) As DataTable
        Dim nomes As New List(Of String)
        Dim linhas As New List(Of Object())
        Dim nomeFolha As String
        Using stream As FileStream = File.Open(FileName, FileMode.Open, FileAccess.Read)
            Using reader As IExcelDataReader = ExcelReaderFactory.CreateReader(stream)
                While sheet <> "" AndAlso reader.Name <> sheet
                    If Not reader.NextResult() Then Throw New ArgumentException("A folha <" & sheet & "> não existe em " & FileName & ".")
                End While
                nomeFolha = reader.Name
                If reader.Read() Then
                    For i As Integer = 0 To reader.FieldCount - 1
                        nomes.Add(Convert.ToString(reader.GetValue(i)).Replace(".", "#"))
                    Next
                End If
                While reader.Read()
                    Dim valores(nomes.Count - 1) As Object
                    For i As Integer = 0 To Math.Min(reader.FieldCount, nomes.Count) - 1
                        valores(i) = reader.GetValue(i)
                    Next
                    If valores.Any(Function(v) Not String.IsNullOrWhiteSpace(Convert.ToString(v))) Then linhas.Add(valores)
                End While
            End Using
        End Using

        Dim dt As New DataTable(nomeFolha)
        For i As Integer = 0 To nomes.Count - 1
            Dim tipos As List(Of Type) = linhas.Where(Function(l) l(i) IsNot Nothing).Select(Function(l) l(i).GetType()).Distinct().ToList()
            dt.Columns.Add(nomes(i), If(tipos.Count = 1, tipos(0), GetType(Object)))
        Next
        For Each valores As Object() In linhas
            dt.Rows.Add(valores)
        Next
        Return dt
    End Function

End Class
