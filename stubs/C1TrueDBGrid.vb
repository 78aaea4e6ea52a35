' Stand-in for ComponentOne's C1TrueDBGrid (C1.Win.C1TrueDBGrid), which no package registry serves
' here. It holds only the members that Form1 and its designer use, and shows its rows in a Windows
' Forms DataGridView.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Printing

Namespace Global.C1.Win.C1TrueDBGrid

    ''' <summary>
    ''' A grid that shows the rows of a DataTable or DataView, or rows of its own made from the
    ''' columns added to it.
    ''' </summary>
    Public Class C1TrueDBGrid
        Inherits UserControl
        Implements ISupportInitialize

        Private ReadOnly grid As New DataGridView
        ''' <summary>The rows shown, in the order the grid shows them.</summary>
        Friend view As DataView = New DataTable().DefaultView
        Friend ReadOnly displayColumns As New List(Of C1DisplayColumn)

        Public Property GroupByCaption As String
        Public Property PropBag As String
        Public Property UseCompatibleTextRendering As Boolean
        Public ReadOnly Property PreviewInfo As New PreviewInfo
        Public ReadOnly Property PrintInfo As New PrintInfo
        Public ReadOnly Property Columns As C1DataColumnCollection
        Public ReadOnly Property Splits As List(Of Split)

        Public Sub New()
            Columns = New C1DataColumnCollection(Me)
            Splits = New List(Of Split) From {New Split(Me)}
            grid.Dock = DockStyle.Fill
            grid.AllowUserToAddRows = False
            grid.DefaultCellStyle.WrapMode = DataGridViewTriState.True
            Controls.Add(grid)
        End Sub

        ''' <summary>
        ''' A DataTable or a DataView. The grid's columns become the source's columns, in order.
        ''' </summary>
        Public Property DataSource As Object
            Get
                Return grid.DataSource
            End Get
            Set(value As Object)
                view = If(TypeOf value Is DataView, DirectCast(value, DataView), DirectCast(value, DataTable).DefaultView)
                Columns.Clear()
                For Each column As DataColumn In view.Table.Columns
                    Columns.Add(New C1DataColumn(column.ColumnName, column.DataType))
                Next
                grid.DataSource = value
            End Set
        End Property

        ''' <summary>
        ''' Binds the grid to rows of its own, made from the columns added with Columns.Add.
        ''' </summary>
        Public Sub SetDataBinding()
            Dim table As New DataTable
            For Each column As C1DataColumn In Columns
                table.Columns.Add(column.Caption, column.DataType)
            Next
            DataSource = table
        End Sub

        ''' <summary>The rows the grid shows now.</summary>
        Public ReadOnly Property Rows As DataRowCollection
            Get
                Return view.Table.Rows
            End Get
        End Property

        Public Function NewRow() As DataRow
            Return view.Table.NewRow()
        End Function

        Friend Sub AutoSizeRow(row As Integer)
            grid.AutoResizeRow(row, DataGridViewAutoSizeRowMode.AllCells)
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            DirectCast(grid, ISupportInitialize).BeginInit()
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            DirectCast(grid, ISupportInitialize).EndInit()
        End Sub
    End Class

    Public Class C1DataColumn
        Friend Owner As C1TrueDBGrid

        Public ReadOnly Property Caption As String
        Public ReadOnly Property DataType As Type

        Public Sub New(caption As String, dataType As Type)
            Me.Caption = caption
            Me.DataType = dataType
        End Sub

        ''' <summary>
        ''' The text shown in this column at the given row of the grid, "" for an empty cell.
        ''' </summary>
        Public Function CellText(row As Integer) As String
            Return Owner.view(row)(Caption).ToString()
        End Function
    End Class

    Public Class C1DataColumnCollection
        Inherits ObjectModel.Collection(Of C1DataColumn)

        Private ReadOnly owner As C1TrueDBGrid

        Friend Sub New(owner As C1TrueDBGrid)
            Me.owner = owner
        End Sub

        Default Public Overloads ReadOnly Property Item(name As String) As C1DataColumn
            Get
                Return Me.First(Function(column) column.Caption = name)
            End Get
        End Property

        Protected Overrides Sub InsertItem(index As Integer, item As C1DataColumn)
            item.Owner = owner
            owner.displayColumns.Insert(index, New C1DisplayColumn(item))
            MyBase.InsertItem(index, item)
        End Sub

        Protected Overrides Sub ClearItems()
            owner.displayColumns.Clear()
            MyBase.ClearItems()
        End Sub
    End Class

    Public Class Split
        Private ReadOnly owner As C1TrueDBGrid

        Friend Sub New(owner As C1TrueDBGrid)
            Me.owner = owner
            Rows = New SplitRowCollection(owner)
        End Sub

        ''' <summary>The grid's columns, in the order they are shown.</summary>
        Public ReadOnly Property DisplayColumns As List(Of C1DisplayColumn)
            Get
                Return owner.displayColumns
            End Get
        End Property

        Public ReadOnly Property Rows As SplitRowCollection
    End Class

    Public Class SplitRowCollection
        Private ReadOnly owner As C1TrueDBGrid

        Friend Sub New(owner As C1TrueDBGrid)
            Me.owner = owner
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return owner.view.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(row As Integer) As SplitRow
            Get
                Return New SplitRow(owner, row)
            End Get
        End Property
    End Class

    Public Class C1DisplayColumn
        Public ReadOnly Property DataColumn As C1DataColumn

        Friend Sub New(dataColumn As C1DataColumn)
            Me.DataColumn = dataColumn
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return DataColumn.Caption
            End Get
        End Property
    End Class

    Public Class SplitRow
        Private ReadOnly owner As C1TrueDBGrid
        Private ReadOnly row As Integer

        Friend Sub New(owner As C1TrueDBGrid, row As Integer)
            Me.owner = owner
            Me.row = row
        End Sub

        ''' <summary>Fits the row's height to its wrapped text.</summary>
        Public Sub AutoSize()
            owner.AutoSizeRow(row)
        End Sub
    End Class

    Public Class PreviewInfo
        Public Property Location As Point
        Public Property Size As Size
        Public Property ZoomFactor As Double
    End Class

    Public Class PrintInfo
        Public Enum MeasurementDeviceEnum
            Printer
        End Enum

        Public Property MeasurementDevice As MeasurementDeviceEnum
        Public Property MeasurementPrinterName As String
        Public Property PageSettings As PageSettings
    End Class

End Namespace
