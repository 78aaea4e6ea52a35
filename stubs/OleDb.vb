' Stand-in for the Excel provider behind System.Data.OleDb (Microsoft.ACE.OLEDB.12.0), a Windows
' component that Mono lacks: Mono's own OleDbConnection throws "OleDb is not implemented". It holds
' only the members Form1 uses and hands the reading of the workbook on to ExcelDataReader. Declared
' in the program's own sources, these classes are taken before the ones in System.Data.
Imports System.Data.Common
Imports System.IO
Imports System.Text.RegularExpressions
Imports ExcelDataReader

Namespace Global.System.Data.OleDb

    ''' <summary>
    ''' A connection to the workbook named by data source='…'. Open reads each worksheet, the first
    ''' row giving the column names (HDR=YES) and every cell read as text (IMEX=1).
    ''' </summary>
    Public Class OleDbConnection
        Private ReadOnly fileName As String
        Friend ReadOnly Sheets As New List(Of DataTable)

        Public Sub New(connectionString As String)
            Dim builder As New DbConnectionStringBuilder With {.ConnectionString = connectionString}
            fileName = builder("data source").ToString()
        End Sub

        Public Sub Open()
            Using stream As FileStream = File.OpenRead(fileName), reader As IExcelDataReader = ExcelReaderFactory.CreateReader(stream)
                Do
                    Dim sheet As New DataTable(reader.Name)
                    If reader.Read() Then
                        For i As Integer = 0 To reader.FieldCount - 1
                            sheet.Columns.Add(If(reader.GetValue(i), "F" & (i + 1)).ToString())
                        Next
                        While reader.Read()
                            Dim row As DataRow = sheet.NewRow()
                            For i As Integer = 0 To sheet.Columns.Count - 1
                                If reader.GetValue(i) IsNot Nothing Then row(i) = reader.GetValue(i).ToString()
                            Next
                            sheet.Rows.Add(row)
                        End While
                    End If
                    Sheets.Add(sheet)
                Loop While reader.NextResult()
            End Using
        End Sub

        Public Sub Close()
            Sheets.Clear()
        End Sub

        ''' <summary>
        ''' A row for each worksheet, in the workbook's order: TABLE_NAME is the sheet's name followed
        ''' by $, TABLE_TYPE is TABLE.
        ''' </summary>
        Public Function GetOleDbSchemaTable(schema As Guid, restrictions As Object()) As DataTable
            Dim tables As New DataTable
            tables.Columns.Add("TABLE_NAME")
            tables.Columns.Add("TABLE_TYPE")
            For Each sheet As DataTable In Sheets
                tables.Rows.Add(sheet.TableName & "$", "TABLE")
            Next
            Return tables
        End Function
    End Class

    Public Class OleDbDataAdapter
        Private ReadOnly selectCommandText As String
        Private ReadOnly connection As OleDbConnection

        Public Sub New(selectCommandText As String, connection As OleDbConnection)
            Me.selectCommandText = selectCommandText
            Me.connection = connection
        End Sub

        ''' <summary>
        ''' Runs select * from [name] on the sheet of that name and returns the number of rows read.
        ''' </summary>
        Public Function Fill(dataTable As DataTable) As Integer
            Dim name As String = Regex.Match(selectCommandText, "\[(.*)\]").Groups(1).Value.Replace("]]", "]")
            Dim sheet As DataTable = connection.Sheets.FirstOrDefault(Function(t) t.TableName & "$" = name)
            If sheet Is Nothing Then
                Throw New InvalidOperationException("The sheet '" & name & "' is not in the workbook.")
            End If
            dataTable.Merge(sheet)
            Return sheet.Rows.Count
        End Function
    End Class

End Namespace
