' Stand-in for the ACT! host's grid with the C1-style members that the add-on calls: Rows, whose
' row 0 is the fixed header row, Rows.Selected, Row, HitTest and the DataSource of a row. It lists
' its records by name and selects them by mouse, Ctrl adding to the selection.
Imports System.Windows.Forms

Namespace Act.Shared.Windows.Forms

    Public Class ActFlexGrid
        Inherits ListBox

        Public Event RowColChange As EventHandler
        Public ReadOnly Rows As RowCollection
        Private CurrentRow As Integer = -1

        Public Sub New()
            SelectionMode = SelectionMode.MultiExtended
            IntegralHeight = False
            Rows = New RowCollection(Me)
            ContextMenu = New ContextMenu
        End Sub

        ''' <summary>
        ''' Shows the records from row 1 on and makes the first one the current row.
        ''' </summary>
        Public Sub SetRecords(ByVal Records As IEnumerable)
            Items.Clear()
            For Each R In Records
                Items.Add(R)
            Next
            Row = If(Items.Count > 0, 1, -1)
        End Sub

        ''' <summary>
        ''' The current row: the one last clicked, -1 for none.
        ''' </summary>
        Public Property Row As Integer
            Get
                Return CurrentRow
            End Get
            Set(ByVal value As Integer)
                CurrentRow = value
                RaiseEvent RowColChange(Me, EventArgs.Empty)
            End Set
        End Property

        ''' <summary>
        ''' Type 1 with the row for a point on a record, type 0 elsewhere.
        ''' </summary>
        Public Function HitTest(ByVal X As Integer, ByVal Y As Integer) As HitTestInfo
            Dim Index = IndexFromPoint(X, Y)
            Return New HitTestInfo With {.Type = If(Index < 0, 0, 1), .Row = Index + 1}
        End Function

        Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
            Dim Hit = HitTest(e.X, e.Y)
            If Hit.Type = 1 Then Row = Hit.Row
            MyBase.OnMouseDown(e)
        End Sub

    End Class

    Public Class HitTestInfo
        Public Type As Integer
        Public Row As Integer
    End Class

    Public Class RowCollection

        Private ReadOnly Grid As ActFlexGrid

        Friend Sub New(ByVal Grid As ActFlexGrid)
            Me.Grid = Grid
        End Sub

        Default Public ReadOnly Property Item(ByVal Index As Integer) As GridRow
            Get
                If Index < 0 Or Index > Grid.Items.Count Then Throw New ArgumentOutOfRangeException("Index")
                Return New GridRow(Grid, Index)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return Grid.Items.Count + 1
            End Get
        End Property

        Public ReadOnly Property Selected As List(Of GridRow)
            Get
                Return (From Index As Integer In Grid.SelectedIndices Select New GridRow(Grid, Index + 1)).ToList
            End Get
        End Property

    End Class

    Public Class GridRow

        Private ReadOnly Grid As ActFlexGrid
        Private ReadOnly Index As Integer

        Friend Sub New(ByVal Grid As ActFlexGrid, ByVal Index As Integer)
            Me.Grid = Grid
            Me.Index = Index
        End Sub

        ''' <summary>
        ''' The row's record; Nothing for the header row.
        ''' </summary>
        Public ReadOnly Property DataSource As Object
            Get
                Return If(Index = 0, Nothing, Grid.Items(Index - 1))
            End Get
        End Property

        ''' <summary>
        ''' The header row is never selected.
        ''' </summary>
        Public Property Selected As Boolean
            Get
                Return Index > 0 AndAlso Grid.GetSelected(Index - 1)
            End Get
            Set(ByVal value As Boolean)
                If Index > 0 Then Grid.SetSelected(Index - 1, value)
            End Set
        End Property

    End Class

End Namespace
