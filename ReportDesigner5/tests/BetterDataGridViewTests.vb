Imports Xunit

Public Class BetterDataGridViewTests
    ''' <summary>
    ''' Drops a row on another row the way a drag by its header ends.
    ''' </summary>
    Private Class DragGrid
        Inherits BetterDataGridView

        ''' <summary>
        ''' Aims 20 px into the target row and halfway down it, then converts to screen coordinates,
        ''' which is what DragEventArgs carries; the data object wraps the dragged row itself.
        ''' </summary>
        Public Sub Drop(ByVal intRow As Integer, ByVal intTarget As Integer)
            Dim rctTarget As Rectangle = GetRowDisplayRectangle(intTarget, False)
            Dim ptScreen As Point = PointToScreen(New Point(rctTarget.X + 20, rctTarget.Y + rctTarget.Height \ 2))
            OnDragDrop(New DragEventArgs(New DataObject(Rows(intRow)), 0, ptScreen.X, ptScreen.Y, DragDropEffects.Move, DragDropEffects.Move))
        End Sub

        Public ReadOnly Property Tags As String()
            Get
                ' The new row is skipped because its cell holds no value, so ToString would fail
                ' on it.
                Return Rows.Cast(Of DataGridViewRow).Where(Function(r) Not r.IsNewRow).Select(Function(r) r.Cells(0).Value.ToString).ToArray
            End Get
        End Property
    End Class

    <Fact>
    Public Sub ARowDroppedOnAnotherTakesItsPlaceButNotOnItselfOrTheNewRow()
        Dim objGrid As New DragGrid With {.Dock = DockStyle.Fill, .AllowUserToOrderRows = True}
        ' Setting AllowUserToOrderRows alone must leave AllowDrop on.
        Assert.True(objGrid.AllowDrop)
        Using frmGrid As New Form With {.Width = 300, .Height = 300}
            frmGrid.Controls.Add(objGrid)
            objGrid.Columns.Add("Tag", "Tag")
            For Each strTag As String In {"A", "B", "C", "D"}
                objGrid.Rows.Add(strTag)
            Next
            frmGrid.Show()
            ' Showing the form and pumping messages lays the rows out, so their display rectangles
            ' are not empty when Drop measures them.
            Application.DoEvents()
            objGrid.Drop(0, 2)
            Assert.Equal({"B", "C", "A", "D"}, objGrid.Tags)
            Assert.True(objGrid.Rows(2).Selected)
            objGrid.Drop(3, 3)
            Assert.Equal({"B", "C", "A", "D"}, objGrid.Tags)
            ' Index 4 is the new row, since adding rows is left allowed.
            objGrid.Drop(1, 4)
            Assert.Equal({"B", "C", "A", "D"}, objGrid.Tags)
        End Using
    End Sub
End Class
