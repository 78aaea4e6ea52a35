Imports System.IO
Imports System.Reflection
Imports C1.Win.C1TrueDBGrid
Imports C1.Win.Input
Imports WindowsAppTEST

''' <summary>
''' Drives Form1 through its own buttons, as a person does after picking a file with Browse.
''' </summary>
Public Class Form1Tests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own instance and so a fresh Form1, which Dispose closes again.
    ''' </summary>
    Private ReadOnly form As New Form1

    ''' <summary>
    ''' Uploads left in the program's folder by an earlier run are removed before the form is shown,
    ''' so no test starts with an existing Data.xlsx or NationB.xlsx.
    ''' </summary>
    Public Sub New()
        DeleteUploads()
        form.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Dispose()
        DeleteUploads()
    End Sub

    ''' <summary>Form1 keeps its uploads in the program's folder, here the test host's.</summary>
    Private Shared Sub DeleteUploads()
        ' File.Delete does nothing for a name that is not there, so the list may name files a test
        ' never makes.
        For Each name As String In {"Data.xlsx", "Data.xml", "DataA.xlsx", "DataA.xml", "NationB.xlsx"}
            File.Delete(Path.Combine(Application.StartupPath, name))
        Next
    End Sub

    Private Function Find(Of T As Control)(name As String) As T
        ' Searches nested controls too. Indexing (0) throws when no control has the name, so a
        ' misspelt name fails the test at once.
        Return DirectCast(form.Controls.Find(name, True)(0), T)
    End Function

    ''' <summary>
    ''' Runs the action, answers each message box or file dialog it shows, and returns the boxes' texts.
    ''' </summary>
    Private Function Answering(answer As DialogResult, action As Action) As List(Of String)
        ' Texts are collected in the order the boxes appear.
        Dim texts As New List(Of String)
        ' A box stays open until its DialogResult takes effect, so a later tick could see it
        ' again; this set makes sure each box is read and answered once.
        Dim answered As New HashSet(Of Form)
        ' A Windows Forms timer ticks on the UI thread. It keeps ticking inside the modal loop
        ' that a box opens during action, which is what lets the handler reach the box.
        Using timer As New Timer With {.Interval = 50}
            AddHandler timer.Tick,
                Sub()
                    For Each box As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f.Modal AndAlso Not answered.Contains(f)).ToList()
                        answered.Add(box)
                        ' Only forms with a private msgbox_text field add a text. Other modal
                        ' forms are answered but leave no entry.
                        Dim text As FieldInfo = box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                        If text IsNot Nothing Then texts.Add(CStr(text.GetValue(box)))
                        box.DialogResult = answer
                    Next
                End Sub
            timer.Start()
            ' Runs synchronously. The timer is disposed by Using as soon as the action returns.
            action()
        End Using
        Return texts
    End Function

    ''' <summary>What Browse leaves behind once a file is picked, then a click on Upload.</summary>
    Private Function Upload(textBox As String, button As String, file As String, Optional answer As DialogResult = DialogResult.OK) As List(Of String)
        ' Path.Combine returns its last part unchanged when that part is an absolute path. A full
        ' path passed as file, as in the Data.xlsx test, is therefore used as is rather than
        ' looked for under data.
        Find(Of TextBox)(textBox).Text = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", file)
        ' The file dialog is skipped, so the button has to be enabled here by hand.
        Find(Of Button)(button).Enabled = True
        Return Answering(answer, AddressOf Find(Of Button)(button).PerformClick)
    End Function

    Private Sub UploadBoth()
        Upload("TextBox2", "Button3", "NationA.xlsx")
        Upload("TextBox3", "Button6", "NationB.xlsx")
    End Sub

    Private Sub Tick(ParamArray names As String())
        Dim pickList As C1MultiSelect = Find(Of C1MultiSelect)("C1MultiSelect1")
        For i As Integer = 0 To pickList.Items.Count - 1
            ' Every item is set either way. Tick() with no names unticks all of them.
            pickList.SetItemChecked(i, names.Contains(pickList.Items(i)))
        Next
    End Sub

    Private Function Shown(gridName As String, column As String) As List(Of String)
        Dim grid As C1TrueDBGrid = Find(Of C1TrueDBGrid)(gridName)
        ' Reads one cell per row in the order the grid's view shows them. An unknown column name
        ' throws in Columns(column).
        Return Enumerable.Range(0, grid.Splits(0).Rows.Count).Select(Function(i) grid.Columns(column).CellText(i)).ToList()
    End Function

    <Fact>
    Public Sub MainWindowComesUpWithGrids3To5BoundAndUploadsDisabledUntilAFileIsPicked()
        For Each grid As String In {"C1TrueDBGrid3", "C1TrueDBGrid4", "C1TrueDBGrid5"}
            Assert.IsType(Of DataTable)(Find(Of C1TrueDBGrid)(grid).DataSource)
        Next
        ' Both buttons are answered with Cancel, so no file is picked. The upload buttons must
        ' still be disabled afterwards.
        Answering(DialogResult.Cancel, AddressOf Find(Of Button)("Button4").PerformClick)
        Answering(DialogResult.Cancel, AddressOf Find(Of Button)("Button1").PerformClick)
        Assert.False(Find(Of Button)("Button3").Enabled)
        Assert.False(Find(Of Button)("Button6").Enabled)
    End Sub

    <Fact>
    Public Sub UploadNationARegroupsNsnIntoGrid1AndDataXml()
        ' Empty means the upload showed no message box at all.
        Assert.Empty(Upload("TextBox2", "Button3", "NationA.xlsx"))

        Dim regrouped As String() = {"1234-56-789-0123", "2345-67-890-1234", "3456-78-901-2345", ""}
        Assert.Equal(regrouped, Shown("C1TrueDBGrid1", "NSN"))
        Assert.Equal({"Bolt", "Nut", "Washer", "Gear"}, Shown("C1TrueDBGrid1", "Name"))
        Dim saved = XDocument.Load(Path.Combine(Application.StartupPath, "Data.xml")).Descendants("NSN").Select(Function(n) n.Value)
        ' The fourth row has an empty NSN, and only three NSN elements are expected in Data.xml.
        Assert.Equal(regrouped.Take(3), saved)
    End Sub

    <Fact>
    Public Sub UploadNationBFillsGrid2AndPicksTheSharedColumnsOnReplaceAndReload()
        ' Puts a NationB.xlsx in the program's folder before the first upload, so that name
        ' already exists there when that upload runs.
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "NationB.xlsx"), Path.Combine(Application.StartupPath, "NationB.xlsx"))
        Upload("TextBox2", "Button3", "NationA.xlsx")

        ' First "Replace File?" answered Yes, then a plain second upload.
        For Each answer As DialogResult In {DialogResult.Yes, DialogResult.OK}
            Upload("TextBox3", "Button6", "NationB.xlsx", answer)
            Assert.Equal({"Screw", "Nut", "Gear"}, Shown("C1TrueDBGrid2", "Name"))
            Assert.Equal({"NSN", "Name"}, Find(Of C1MultiSelect)("C1MultiSelect1").Items.Cast(Of String))
            Assert.Equal({"NSN", "Name", "Maker"}, Find(Of C1TrueDBGrid)("C1TrueDBGrid5").Splits(0).DisplayColumns.Select(Function(c) c.Name))
        Next
    End Sub

    <Fact>
    Public Sub AWorkbookNamedDataXlsxIsUploadedAsItself()
        ' The folder name contains a space, and the workbook carries the same name Form1 gives its
        ' own upload.
        Dim folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "Nation A")).FullName
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "NationA.xlsx"), Path.Combine(folder, "Data.xlsx"), True)

        Assert.Empty(Upload("TextBox2", "Button3", Path.Combine(folder, "Data.xlsx")))

        Assert.Equal({"Bolt", "Nut", "Washer", "Gear"}, Shown("C1TrueDBGrid1", "Name"))
    End Sub

    <Fact>
    Public Sub AFileThatIsNoWorkbookShowsTheErrorAndKeepsGrid1()
        ' Single requires exactly one message box, and NotEmpty requires its text to be non-empty.
        Assert.NotEmpty(Assert.Single(Upload("TextBox2", "Button3", "NotAWorkbook.xlsx")))
        Assert.Null(Find(Of C1TrueDBGrid)("C1TrueDBGrid1").DataSource)

        Upload("TextBox2", "Button3", "NationA.xlsx")

        Dim messages As List(Of String) = Upload("TextBox2", "Button3", "NotAWorkbook.xlsx")

        Assert.NotEmpty(Assert.Single(messages))
        ' A failed upload after a good one leaves the four rows already shown.
        Assert.Equal(4, Shown("C1TrueDBGrid1", "NSN").Count)
    End Sub

    <Fact>
    Public Sub CompareListsMatchesOfBothGridsWithOrAndAnd()
        UploadBoth()
        Tick("NSN", "Name")

        ' With NSN and Name ticked, the first compare reports 4 matches, made up of rows from both
        ' grids.
        Assert.Equal({"4"}, Answering(DialogResult.OK, AddressOf Find(Of Button)("Button2").PerformClick))
        Assert.Equal({"Bolt", "Nut", "Screw", "Nut"}, Shown("C1TrueDBGrid5", "Name"))

        Find(Of RadioButton)("RadioButton2").Checked = True
        ' With RadioButton2 checked, the same ticks report 2 matches.
        Assert.Equal({"2"}, Answering(DialogResult.OK, AddressOf Find(Of Button)("Button2").PerformClick))
        Assert.Equal({"Beta", "3"}, Shown("C1TrueDBGrid5", "Maker"))
    End Sub

    <Fact>
    Public Sub CompareWithNothingMatchingSaysSo()
        UploadBoth()

        ' Nothing is ticked here, so there are two boxes, read in the order shown.
        Assert.Equal({"No Matches Found", "0"}, Answering(DialogResult.OK, AddressOf Find(Of Button)("Button2").PerformClick))
        Assert.Empty(Shown("C1TrueDBGrid5", "Name"))
    End Sub

    <Fact>
    Public Sub SearchListsGrid1RowsOnlyAndNothingWhenNothingIsTicked()
        UploadBoth()
        Dim search As Button = Find(Of Button)("Button7")
        ' Invoking the protected OnClick raises Click directly. PerformClick does nothing when the
        ' button cannot be selected.
        Dim click As MethodInfo = GetType(Button).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance)

        Tick("NSN", "Name")
        ' This call is not wrapped in Answering, so a modal box shown by the search would block
        ' the test.
        click.Invoke(search, {EventArgs.Empty})
        Assert.Equal({"Bolt", "Nut", "Gear"}, Shown("C1TrueDBGrid5", "Name"))

        Tick()
        click.Invoke(search, {EventArgs.Empty})
        Assert.Empty(Shown("C1TrueDBGrid5", "Name"))
    End Sub

End Class
