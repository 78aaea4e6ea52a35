' Loads two Excel workbooks into two grids and copies the rows whose chosen columns match between
' them into a result grid. Each upload copies the picked workbook beside the program as Data.xlsx
' or DataA.xlsx, reads one sheet through the ACE OLE DB provider and writes it to Data.xml or
' DataA.xml. It then hyphenates NSN values in that XML and binds the reloaded table to grid 1 or
' grid 2. Uploading the second workbook builds the pick list of column names both grids share and
' gives the result grid grid 1's columns, so grid 1 needs loading first. The two search buttons
' then compare cell text on the chosen columns under an AND or OR rule set by the radio buttons.
Imports C1.Win.C1TrueDBGrid
Imports System.Data.OleDb
Imports System.IO
Imports C1.Win.Input
Imports System.Xml
Imports System.Text.RegularExpressions
Imports System.Xml.Linq


Public Class Form1
    ''' <summary>
    ''' Both upload readers share this connection and the adapter below: each call replaces them,
    ''' and their Catch blocks close whatever connection the field holds.
    ''' </summary>
    Private conn As OleDbConnection
    Private adap As OleDbDataAdapter
    ''' <summary>
    ''' Only picks the first workbook and enables its upload button; nothing is copied or read until
    ''' Button3 is clicked.
    ''' </summary>
    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click

        OpenFileDialog1.InitialDirectory = "C:\temp"
        OpenFileDialog1.Filter = "Excel File (*.xlsx)|*.xlsx"
        If OpenFileDialog1.ShowDialog() = DialogResult.OK Then
            TextBox2.Text = OpenFileDialog1.FileName
            Button3.Enabled = True
        End If

    End Sub

    ''' <summary>
    ''' Copies the picked workbook next to the program under the fixed name Data.xlsx, reads it and
    ''' refreshes grid 1. For example, C:\temp\Parts.xlsx is copied to the startup folder as
    ''' Parts.xlsx, any earlier Data.xlsx is deleted, and Parts.xlsx is renamed to Data.xlsx.
    ''' Because earlier uploads are renamed away, the replace prompt appears only when a file of the
    ''' same name is still in the startup folder, such as a workbook that is itself named Data.xlsx.
    ''' </summary>
    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click

        Dim fileNameD As String

        ' Only the file name is kept, so the copy lands in the startup folder whatever folder the
        ' workbook came from.
        fileNameD = Path.Combine(Application.StartupPath, Path.GetFileName(TextBox2.Text))

        Dim fileName1 As String
        fileName1 = Path.Combine(Application.StartupPath, "Data.xlsx")

        Dim Msg1 As String

        If File.Exists(fileNameD) Then

            Msg1 = "Destination already exists!" & vbCrLf & vbCrLf & _
                "File: " & fileNameD
            Dim result As DialogResult

            result = MessageBox.Show(Msg1, "Replace File?", MessageBoxButtons.YesNo, MessageBoxIcon.Question)


            ' Answering No leaves the folder and grid 1 as they were; only the row autosizing
            ' below still runs.
            If result = DialogResult.Yes Then
                File.Copy(TextBox2.Text, fileNameD, True)
                ' A workbook that is itself named Data.xlsx has just been copied over the previous
                ' one, and is neither removed nor renamed.
                If String.Compare(fileNameD, fileName1, True) <> 0 Then
                    ' The old Data.xlsx is deleted first because RenameFile throws when a file
                    ' with the target name already exists.
                    If File.Exists(fileName1) Then
                        My.Computer.FileSystem.DeleteFile(fileName1)
                    End If
                    My.Computer.FileSystem.RenameFile(fileNameD, "Data.xlsx")
                End If

                ' On an error the message is shown and Nothing returned, and grid 1 keeps its rows.
                If makeDataTableFromSheetNameUpload() IsNot Nothing Then
                    loadgrid()
                End If

            End If
        Else
            ' No overwrite flag is needed here, since the destination was just found to be absent.
            File.Copy(TextBox2.Text, fileNameD)
            If String.Compare(fileNameD, fileName1, True) <> 0 Then
                If File.Exists(fileName1) Then
                    My.Computer.FileSystem.DeleteFile(fileName1)
                End If
                My.Computer.FileSystem.RenameFile(fileNameD, "Data.xlsx")
            End If

            If makeDataTableFromSheetNameUpload() IsNot Nothing Then
                loadgrid()
            End If

        End If

        ' Row heights are fitted to the newly bound cell text; this also runs when the upload was
        ' declined or failed.
        For i As Integer = 0 To C1TrueDBGrid1.Splits(0).Rows.Count - 1

            C1TrueDBGrid1.Splits(0).Rows(i).AutoSize()

        Next
        C1MultiSelect1.TagWrap = True

    End Sub
    ''' <summary>
    ''' Same as Button4 for the second workbook, filling TextBox3 and enabling Button6.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        OpenFileDialog1.InitialDirectory = "C:\temp"
        OpenFileDialog1.Filter = "Excel File (*.xlsx)|*.xlsx"
        If OpenFileDialog1.ShowDialog() = DialogResult.OK Then
            TextBox3.Text = OpenFileDialog1.FileName
            Button6.Enabled = True
        End If
    End Sub
    ''' <summary>
    ''' Mirrors Button3 for the second workbook, stored as DataA.xlsx and shown in grid 2. It then
    ''' rebuilds the pick list and the result grid's columns from both grids as they now stand.
    ''' Loading grid 1 again afterwards refreshes neither of them.
    ''' </summary>
    Private Sub Button6_Click(sender As Object, e As EventArgs) Handles Button6.Click

        Dim fileNameA As String

        fileNameA = Path.Combine(Application.StartupPath, Path.GetFileName(TextBox3.Text))

        Dim fileNameB As String
        fileNameB = Path.Combine(Application.StartupPath, "DataA.xlsx")

        Dim Msg1 As String

        If File.Exists(fileNameA) Then

            Msg1 = "Destination already exists!" & vbCrLf & vbCrLf & _
                "File: " & fileNameA
            Dim result As DialogResult

            result = MessageBox.Show(Msg1, "Replace File?", MessageBoxButtons.YesNo, MessageBoxIcon.Question)


            If result = DialogResult.Yes Then
                File.Copy(TextBox3.Text, fileNameA, True)
                ' As in Button3, the rename is skipped when the workbook is already named
                ' DataA.xlsx; the names are compared without regard to case.
                If String.Compare(fileNameA, fileNameB, True) <> 0 Then
                    If File.Exists(fileNameB) Then
                        My.Computer.FileSystem.DeleteFile(fileNameB)
                    End If
                    My.Computer.FileSystem.RenameFile(fileNameA, "DataA.xlsx")
                End If

                If makeDataTableFromSheetNameUploadA() IsNot Nothing Then
                    loadgridA()
                End If

            End If
        Else
            File.Copy(TextBox3.Text, fileNameA)
            If String.Compare(fileNameA, fileNameB, True) <> 0 Then
                If File.Exists(fileNameB) Then
                    My.Computer.FileSystem.DeleteFile(fileNameB)
                End If
                My.Computer.FileSystem.RenameFile(fileNameA, "DataA.xlsx")
            End If

            If makeDataTableFromSheetNameUploadA() IsNot Nothing Then
                loadgridA()
            End If
        End If

        ' The pick list is built anew after every upload, from each column name that both grids
        ' share. Exit For stops after the first match, so each grid 1 column is added at most once.
        C1MultiSelect1.Items.Clear()
        ' For example, grid 1 columns NSN, Name and Qty against grid 2 columns Name and NSN give
        ' the pick list NSN, Name, in grid 1's order.
        For i As Integer = 0 To C1TrueDBGrid1.Splits(0).DisplayColumns.Count - 1

            For a As Integer = 0 To C1TrueDBGrid2.Splits(0).DisplayColumns.Count - 1

                If C1TrueDBGrid1.Splits(0).DisplayColumns(i).Name = C1TrueDBGrid2.Splits(0).DisplayColumns(a).Name Then
                    C1MultiSelect1.Items.Add(C1TrueDBGrid1.Splits(0).DisplayColumns(i).Name)
                    Exit For
                End If
            Next
        Next
        C1MultiSelect1.TagWrap = True

        ' The result grid takes grid 1's column names and types in display order, in place of the
        ' ones it had. The copy loops fill rows by this index.
        C1TrueDBGrid5.Columns.Clear()
        For i As Integer = 0 To C1TrueDBGrid1.Splits(0).DisplayColumns.Count - 1
            C1TrueDBGrid5.Columns.Add(New C1DataColumn(C1TrueDBGrid1.Splits(0).DisplayColumns(i).Name, C1TrueDBGrid1.Splits(0).DisplayColumns(i).DataColumn.DataType))
        Next

        ' Rebinding makes the grid use the column set just built.
        C1TrueDBGrid5.SetDataBinding()
    End Sub
    ''' <summary>
    ''' Reads one sheet of Data.xlsx into a one-table DataSet and saves that table as Data.xml. The
    ''' caller only tests the returned DataSet against Nothing, and loadgrid reads the file instead.
    ''' </summary>
    Private Function makeDataTableFromSheetNameUpload() As DataSet
        Try
            ' Create DataSet
            Dim ds As New DataSet
            'Name of the Excel sheet to Select
            Dim workSheet As String
            'Build the File Path
            Dim fileName As String = Application.StartupPath + "\Data.xlsx"
            'Create Connection to Excel work book
            conn = New OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0; data source='" + fileName + "';Extended Properties=""Excel 12.0;HDR=YES;IMEX=1"" ")

            ' In the connection string opened here, HDR=YES takes the first sheet row as column
            ' names, and IMEX=1 has the driver read mixed-type columns as text.
            conn.Open()
            'Create New DataTable
            Dim dt As New DataTable
            'Get Name of First Sheet
            workSheet = getSheetName(conn)
            'Create new Data adapter to Select Sheet data into data table.
            adap = New OleDbDataAdapter("select * from [" & workSheet.Replace("]", "]]") & "]", conn)

            'Fill DataTable
            adap.Fill(dt)
            'Add DataTable to DataSet
            ds.Tables.Add(dt)
            'Close Connection
            conn.Close()
            ' This file, not the returned DataSet, is what loadgrid loads into grid 1.
            ds.Tables(0).WriteXml(Application.StartupPath + "\Data.xml")
            Return ds
        Catch
            ' Any failure lands here, including an empty sheet name that makes the query invalid.
            ' The connection is closed if one exists, and the error text is shown.
            If conn IsNot Nothing Then conn.Close()
            MsgBox(Err.Description)
        End Try
    End Function

    ''' <summary>
    ''' Same steps as makeDataTableFromSheetNameUpload, for DataA.xlsx, writing DataA.xml for
    ''' loadgridA.
    ''' </summary>
    Private Function makeDataTableFromSheetNameUploadA() As DataSet
        Try
            Dim ds As New DataSet
            Dim workSheet As String

            Dim fileName As String = Application.StartupPath + "\DataA.xlsx"

            conn = New OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0; data source='" + fileName + "';Extended Properties=""Excel 12.0;HDR=YES;IMEX=1"" ")

            conn.Open()
            Dim dt As New DataTable
            workSheet = getSheetName(conn)

            ' A closing bracket in the sheet name is doubled so the name stays inside the
            ' bracketed identifier.
            adap = New OleDbDataAdapter("select * from [" & workSheet.Replace("]", "]]") & "]", conn)

            adap.Fill(dt)

            ds.Tables.Add(dt)

            conn.Close()

            ds.Tables(0).WriteXml(Application.StartupPath + "\DataA.xml")
            Return ds


        Catch
            If conn IsNot Nothing Then conn.Close()
            MsgBox(Err.Description)
        End Try
    End Function

    ''' <summary>
    ''' Returns the TABLE_NAME of the first row the provider lists among objects of type TABLE. With
    ''' no such row it returns an empty string, and the caller's query then fails into its Catch.
    ''' </summary>
    Private Function getSheetName(ByVal objConn As OleDbConnection) As String
        Dim sheetName As String = String.Empty
        Dim schemaTable As DataTable = objConn.GetOleDbSchemaTable( _
            OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})


        If schemaTable.Rows.Count > 0 Then
            With schemaTable.Rows
                sheetName = .Item(0)("TABLE_NAME")
            End With
        End If

        Return sheetName
    End Function
    ''' <summary>
    ''' Hyphenates the NSN elements in Data.xml, saves the file, and binds its first table to grid
    ''' 1.
    ''' </summary>
    Private Sub loadgrid()


        Dim xd As XDocument = XDocument.Load(Application.StartupPath + "\Data.xml")
        Dim nsnElements = xd.Descendants("NSN").ToList()
        ' Only elements named NSN, that is a column headed NSN, are changed. Each run of 13 digits
        ' is split 4-2-3-4, so 1234567890123 becomes 1234-56-789-0123. An already hyphenated value
        ' has no 13 consecutive digits and is left alone, and in a 14-digit run only the first 13
        ' digits are grouped.
        nsnElements.ForEach(Sub(nsn) nsn.Value = Regex.Replace(nsn.Value, "(\d{4})(\d{2})(\d{3})(\d{4})", "$1-$2-$3-$4"))

        ' The reformatted text is saved and then reread, so grid 1 shows the hyphenated values and
        ' the searches compare them.
        xd.Save(Application.StartupPath + "\Data.xml")

        Dim ds As New DataSet
        ' Data.xml was written without a schema, so ReadXml infers the columns and they come back
        ' as text.
        ds.ReadXml(Application.StartupPath + "\Data.xml")
        ' A sheet without data rows is written as no table at all, and then shows as an empty grid.
        If ds.Tables.Count = 0 Then ds.Tables.Add()

        C1TrueDBGrid1.DataSource = ds.Tables(0)

        ' Grid 1 is enabled only when rows arrived and is never disabled here, so an empty reload
        ' after a full one leaves it enabled.
        If ds.Tables(0).Rows.Count > 0 Then

            C1TrueDBGrid1.Enabled = True

        End If

    End Sub
    ''' <summary>
    ''' Same as loadgrid, for DataA.xml and grid 2, except that grid 2's Enabled state is left as it
    ''' is.
    ''' </summary>
    Private Sub loadgridA()
        Dim xd As XDocument = XDocument.Load(Application.StartupPath + "\DataA.xml")
        Dim nsnElements = xd.Descendants("NSN").ToList()
        nsnElements.ForEach(Sub(nsn) nsn.Value = Regex.Replace(nsn.Value, "(\d{4})(\d{2})(\d{3})(\d{4})", "$1-$2-$3-$4"))

        xd.Save(Application.StartupPath + "\DataA.xml")

        Dim ds As New DataSet
        ds.ReadXml(Application.StartupPath + "\DataA.xml")
        If ds.Tables.Count = 0 Then ds.Tables.Add()

        C1TrueDBGrid2.DataSource = ds.Tables(0)

    End Sub
    ''' <summary>
    ''' Judges each selected column on its own. A grid 1 row is copied to the result grid when some
    ''' grid 2 row has the same cell text, for every selected column (AND) or for at least one (OR).
    ''' The matching grid 2 row need not be the same for each column. For example, with A and B
    ''' selected, grid 1 row (1, 2) against grid 2 rows (1, 9) and (8, 2) passes AND here, though
    ''' Button2 would not keep it. Only grid 1 rows are added.
    ''' </summary>
    Private Sub Button7_Click(sender As Object, e As EventArgs) Handles Button7.Click  ''SEARCH

        C1TrueDBGrid5.Rows.Clear()

        ' Holds one flag per selected column, reset for each grid 1 row. With nothing selected the
        ' array is empty and the Count check below skips the search.
        Dim columnMatched(C1MultiSelect1.SelectedItems.Count - 1) As Boolean

        If C1MultiSelect1.SelectedItems.Count > 0 Then

            For i As Integer = 0 To C1TrueDBGrid1.Splits(0).Rows.Count - 1

                For c As Integer = 0 To C1MultiSelect1.SelectedItems.Count - 1
                    columnMatched(c) = False

                    For j As Integer = 0 To C1TrueDBGrid2.Splits(0).Rows.Count - 1

                        If C1MultiSelect1.SelectedItems(c).Value IsNot Nothing Then


                            ' Comparison is on the cells' text, not on their underlying values.
                            If C1TrueDBGrid1.Columns(C1MultiSelect1.SelectedItems(c).Value.ToString).CellText(i) = C1TrueDBGrid2.Columns(C1MultiSelect1.SelectedItems(c).Value.ToString).CellText(j) Then

                                columnMatched(c) = True
                                ' One matching grid 2 row settles this column, so the scan of grid
                                ' 2 stops.
                                Exit For

                            End If

                        End If
                    Next j
                Next c
                ' The AND and OR blocks are separate Ifs that read the same flags computed above.
                If RadioButton2.Checked = True Then
                    Dim anyUnmatched As Boolean = False
                    For q As Integer = 0 To columnMatched.Count - 1
                        If columnMatched(q) = False Then
                            anyUnmatched = True
                            Exit For
                        End If
                    Next q

                    If anyUnmatched = False Then
                        Dim row As DataRow = C1TrueDBGrid5.NewRow
                        For l As Integer = 0 To C1TrueDBGrid1.Splits(0).DisplayColumns.Count - 1
                            ' Values go in by position, which relies on Button6 having given the
                            ' result grid grid 1's columns in display order.
                            row(l) = C1TrueDBGrid1.Splits(0).DisplayColumns(l).DataColumn.CellText(i)

                        Next
                        C1TrueDBGrid5.Rows.Add(row)
                    End If
                End If
                If RadioButton1.Checked = True Then
                    Dim noneMatched As Boolean = True
                    For q As Integer = 0 To columnMatched.Count - 1
                        If columnMatched(q) = True Then
                            noneMatched = False
                            Exit For
                        End If
                    Next q
                    If noneMatched = False Then
                        Dim row As DataRow = C1TrueDBGrid5.NewRow
                        For l As Integer = 0 To C1TrueDBGrid1.Splits(0).DisplayColumns.Count - 1
                            row(l) = C1TrueDBGrid1.Splits(0).DisplayColumns(l).DataColumn.CellText(i)

                        Next
                        C1TrueDBGrid5.Rows.Add(row)
                    End If
                End If

            Next i

        End If
    End Sub

    ''' <summary>
    ''' Builds the columns of grids 3, 4 and 5 from the columns grids 1 and 2 carry when the form
    ''' opens, before any workbook is loaded. Button6 later replaces grid 5's columns.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        For i As Integer = 0 To C1TrueDBGrid1.Splits(0).DisplayColumns.Count - 1
            C1TrueDBGrid3.Columns.Add(New C1DataColumn(C1TrueDBGrid1.Splits(0).DisplayColumns(i).Name, C1TrueDBGrid1.Splits(0).DisplayColumns(0).DataColumn.DataType))

        Next

        C1TrueDBGrid3.SetDataBinding()

        For i As Integer = 0 To C1TrueDBGrid2.Splits(0).DisplayColumns.Count - 1

            C1TrueDBGrid5.Columns.Add(New C1DataColumn(C1TrueDBGrid2.Splits(0).DisplayColumns(i).Name, C1TrueDBGrid2.Splits(0).DisplayColumns(0).DataColumn.DataType))

            C1TrueDBGrid4.Columns.Add(New C1DataColumn(C1TrueDBGrid2.Splits(0).DisplayColumns(i).Name, C1TrueDBGrid2.Splits(0).DisplayColumns(0).DataColumn.DataType))
        Next

        C1TrueDBGrid4.SetDataBinding()
        C1TrueDBGrid5.SetDataBinding()
    End Sub

    ''' <summary>
    ''' Pairs whole rows: a row is kept when one row of the other grid matches it, on any selected
    ''' column (OR) or on all of them (AND). Grid 1 is scanned against grid 2, then grid 2 against
    ''' grid 1, and rows with a blank first column are skipped on both sides. The collected rows are
    ''' then copied into a new DataTable that becomes the result grid's source.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click


        C1TrueDBGrid5.Rows.Clear()
        If RadioButton1.Checked = True Then   'OR
            For i As Integer = 0 To C1TrueDBGrid1.Splits(0).Rows.Count - 1

                Dim IsMatch As Boolean = False
                ' A blank first column marks a row as empty, so the row is neither searched nor
                ' matched against.
                If C1TrueDBGrid1.Columns(0).CellText(i) <> "" Then

                    For j As Integer = 0 To C1TrueDBGrid2.Splits(0).Rows.Count - 1

                        If C1TrueDBGrid2.Columns(0).CellText(j) <> "" Then

                            For s As Integer = 0 To C1MultiSelect1.SelectedItems.Count - 1


                                ' The selected value names a column in both grids, since the pick
                                ' list offers only names the two grids share.
                                If C1TrueDBGrid1.Columns(C1MultiSelect1.SelectedItems(s).Value).CellText(i) = C1TrueDBGrid2.Columns(C1MultiSelect1.SelectedItems(s).Value).CellText(j) Then

                                    IsMatch = True
                                    Exit For

                                End If
                            Next s
                            ' Exit For above leaves only the column loop, so this check ends the
                            ' grid 2 scan once a row has matched.
                            If IsMatch = True Then
                                Exit For
                            End If
                        End If
                    Next j
                    If IsMatch = True Then

                        Dim row As DataRow = C1TrueDBGrid5.NewRow

                        For k As Integer = 0 To C1TrueDBGrid1.Splits(0).DisplayColumns.Count - 1

                            row(k) = C1TrueDBGrid1.Splits(0).DisplayColumns(k).DataColumn.CellText(i)
                        Next

                        C1TrueDBGrid5.Rows.Add(row)

                    End If
                End If

            Next i
            ' The comparison is symmetric, so every pair found in the first pass is found again
            ' here and its grid 2 row is added as well, after the grid 1 rows.
            For i As Integer = 0 To C1TrueDBGrid2.Splits(0).Rows.Count - 1

                Dim IsMatch As Boolean = False
                If C1TrueDBGrid2.Columns(0).CellText(i) <> "" Then


                    For j As Integer = 0 To C1TrueDBGrid1.Splits(0).Rows.Count - 1


                        If C1TrueDBGrid1.Columns(0).CellText(j) <> "" Then


                            For s As Integer = 0 To C1MultiSelect1.SelectedItems.Count - 1


                                If C1TrueDBGrid2.Columns(C1MultiSelect1.SelectedItems(s).Value).CellText(i) = C1TrueDBGrid1.Columns(C1MultiSelect1.SelectedItems(s).Value).CellText(j) Then

                                    IsMatch = True
                                    Exit For

                                End If
                            Next s
                            If IsMatch = True Then
                                Exit For
                            End If
                        End If
                    Next j
                    If IsMatch = True Then


                        ' Grid 2's cells beyond the result grid's last column are left out.
                        Dim row As DataRow = C1TrueDBGrid5.NewRow

                        For k As Integer = 0 To Math.Min(C1TrueDBGrid2.Splits(0).DisplayColumns.Count, C1TrueDBGrid5.Splits(0).DisplayColumns.Count) - 1

                            row(k) = C1TrueDBGrid2.Splits(0).DisplayColumns(k).DataColumn.CellText(i)
                        Next

                        C1TrueDBGrid5.Rows.Add(row)

                    End If
                End If

            Next i

        End If
        If RadioButton2.Checked = True Then  'AND
            For i As Integer = 0 To C1TrueDBGrid1.Splits(0).Rows.Count - 1
                If C1TrueDBGrid1.Columns(0).CellText(i) <> "" Then
                    ' IsMatch starts True, so with no columns selected, or no non-blank row on
                    ' the other side, the row is not kept.
                    Dim IsMatch As Boolean = True


                    For j As Integer = 0 To C1TrueDBGrid2.Splits(0).Rows.Count - 1

                        If C1TrueDBGrid2.Columns(0).CellText(j) <> "" Then

                            For s As Integer = 0 To C1MultiSelect1.SelectedItems.Count - 1

                                ' Here IsMatch works inverted: the first differing column sets it
                                ' True and stops. It ends False only when every selected column is
                                ' equal, which is the case that keeps the row. For example, with A
                                ' and B selected and grid 1 row (1, 2), grid 2 row (1, 9) stops at
                                ' B with True, while grid 2 row (1, 2) ends False and the row is
                                ' kept.
                                If C1TrueDBGrid1.Columns(C1MultiSelect1.SelectedItems(s).Value).CellText(i) <> C1TrueDBGrid2.Columns(C1MultiSelect1.SelectedItems(s).Value).CellText(j) Then

                                    IsMatch = True
                                    Exit For
                                Else
                                    IsMatch = False

                                End If
                            Next s

                            ' False means this grid 2 row agreed on all selected columns, so no
                            ' further rows need checking.
                            If IsMatch = False Then
                                Exit For
                            End If

                        End If

                    Next j
                    If IsMatch = False Then
                        Dim row1 As DataRow = C1TrueDBGrid5.NewRow

                        For k As Integer = 0 To C1TrueDBGrid1.Splits(0).DisplayColumns.Count - 1

                            row1(k) = C1TrueDBGrid1.Splits(0).DisplayColumns(k).DataColumn.CellText(i)
                        Next

                        C1TrueDBGrid5.Rows.Add(row1)
                    End If

                End If
            Next i
            ' Grid 2 rows are checked against grid 1 by the same all-columns rule.
            For i As Integer = 0 To C1TrueDBGrid2.Splits(0).Rows.Count - 1
                If C1TrueDBGrid2.Columns(0).CellText(i) <> "" Then


                    Dim IsMatch As Boolean = True

                    For j As Integer = 0 To C1TrueDBGrid1.Splits(0).Rows.Count - 1
                        If C1TrueDBGrid1.Columns(0).CellText(j) <> "" Then

                            For s As Integer = 0 To C1MultiSelect1.SelectedItems.Count - 1


                                If C1TrueDBGrid2.Columns(C1MultiSelect1.SelectedItems(s).Value).CellText(i) <> C1TrueDBGrid1.Columns(C1MultiSelect1.SelectedItems(s).Value).CellText(j) Then

                                    IsMatch = True
                                    Exit For
                                Else
                                    IsMatch = False

                                End If
                            Next s

                            If IsMatch = False Then

                                Exit For

                            End If
                        End If

                    Next j
                    If IsMatch = False Then

                        Dim row1 As DataRow = C1TrueDBGrid5.NewRow

                        For k As Integer = 0 To Math.Min(C1TrueDBGrid2.Splits(0).DisplayColumns.Count, C1TrueDBGrid5.Splits(0).DisplayColumns.Count) - 1

                            row1(k) = C1TrueDBGrid2.Splits(0).DisplayColumns(k).DataColumn.CellText(i)

                        Next

                        C1TrueDBGrid5.Rows.Add(row1)


                    End If
                End If

            Next i

        End If
        ' Checked after both passes, so the message appears whenever no row was added, including
        ' when no column was selected.
        If C1TrueDBGrid5.Rows.Count = 0 Then
            MsgBox("No Matches Found")
        End If

        ' The result rows are copied into a fresh DataTable with the result grid's column names
        ' and types. The message box below shows how many rows were copied before that table is
        ' bound.
        Dim dt As New DataTable()


        For aa = 0 To C1TrueDBGrid5.Splits(0).DisplayColumns.Count - 1
            dt.Columns.Add(New DataColumn(C1TrueDBGrid5.Splits(0).DisplayColumns(aa).Name, C1TrueDBGrid5.Splits(0).DisplayColumns(aa).DataColumn.DataType))

        Next
        For Each resultRow As DataRow In C1TrueDBGrid5.Rows
            ' ItemArray passes the values by position into dt's columns, which were built just
            ' above in display order.
            dt.Rows.Add(resultRow.ItemArray)
        Next
        MsgBox(dt.Rows.Count)

        ' Binding a DataView over the copy replaces whatever source the result grid had.
        C1TrueDBGrid5.DataSource = DataTableExtensions.AsDataView(dt)

    End Sub
End Class
