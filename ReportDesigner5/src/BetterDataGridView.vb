''' <summary>
''' Extends DataGridView so that rows can be reordered by dragging their row header. A left press on
''' a header starts a drag carrying the row object itself. The Move effect appears only while
''' ValidRowDragDrop accepts the hovered row, and the drop repeats that check before moving and
''' selecting the row.
''' </summary>
Public Class BetterDataGridView
    Inherits DataGridView
    Sub New()
        MyBase.New()
    End Sub

    Private _AllowUserToOrderRows As Boolean = False

    <System.ComponentModel.Category("Behavior")> _
    <System.ComponentModel.DefaultValue(False)> _
    Public Property AllowUserToOrderRows() As Boolean
        Get
            Return _AllowUserToOrderRows
        End Get
        Set(ByVal value As Boolean)
            _AllowUserToOrderRows = value
            ' Rows can only be dropped on a grid that takes drops.
            If value Then AllowDrop = True
        End Set
    End Property

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)

        Dim hti As HitTestInfo = HitTest(e.X, e.Y)

        ' Column -1 is the row header, so plain cell clicks never start a drag.
        If AllowUserToOrderRows AndAlso e.Button = Windows.Forms.MouseButtons.Left AndAlso hti.ColumnIndex = -1 AndAlso ValidRow(hti.RowIndex) Then
            Me.DoDragDrop(Rows(hti.RowIndex), DragDropEffects.Move)
        End If

    End Sub

    Protected Overrides Sub OnDragOver(ByVal e As DragEventArgs)
        MyBase.OnDragOver(e)

        Dim dragRow As DataGridViewRow = e.Data.GetData(GetType(DataGridViewRow))
        Dim targetIndex As Integer = GetRowIndex(e)

        e.Effect = IIf(ValidRowDragDrop(dragRow, targetIndex), DragDropEffects.Move, DragDropEffects.None)

    End Sub

    Protected Overrides Sub OnDragDrop(ByVal e As DragEventArgs)
        MyBase.OnDragDrop(e)

        Dim dragRow As DataGridViewRow = e.Data.GetData(GetType(DataGridViewRow))
        Dim targetIndex As Integer = GetRowIndex(e)

        If e.Effect = DragDropEffects.Move AndAlso ValidRowDragDrop(dragRow, targetIndex) Then
            Me.EndEdit()

            Rows.Remove(dragRow)
            ' Inserting after removal puts the row at the hovered index. Dragging row 1 onto row 3
            ' lands it after the old row 3; dragging row 3 onto row 1 lands it before the old row
            ' 1.
            Rows.Insert(targetIndex, dragRow)

            ClearSelection()

            dragRow.Selected = True

        End If

    End Sub

    Protected Function ValidRow(ByVal rowIndex As Integer) As Boolean
        ' Excludes the trailing new-row placeholder when AllowUserToAddRows is on; HitTest's -1
        ' for "no row" also fails.
        Return rowIndex >= 0 AndAlso rowIndex < Rows.Count - IIf(AllowUserToAddRows, 1, 0)
    End Function

    Protected Function GetRowIndex(ByVal e As DragEventArgs) As Integer
        ' Drag coordinates are in screen space, so they are converted to client space before hit
        ' testing.
        With PointToClient(New Point(e.X, e.Y))
            Return HitTest(.X, .Y).RowIndex
        End With
    End Function

    Protected Function ValidRowDragDrop(ByVal dragRow As DataGridViewRow, ByVal targetIndex As Integer) As Boolean
        ' Rejects non-row data, targets outside the movable rows, drops onto the same row, and
        ' rows belonging to another grid.
        Return Not (dragRow Is Nothing OrElse Not ValidRow(targetIndex) OrElse targetIndex = dragRow.Index OrElse Not Rows.Contains(dragRow))

    End Function
End Class
