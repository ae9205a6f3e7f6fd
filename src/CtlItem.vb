''' <summary>
''' Stacks controls vertically inside Panel1 and keeps them in a ClsFastCollection in the same
''' order. AddRow puts each new control below the last one, separated by the top padding. It
''' stretches the control to the panel width, anchors it left and right, and grows the panel by the
''' control's height. The first row resets the panel height to zero. RemoveRow takes a zero-based
''' index and adds one when reading the collection. It shrinks the panel and moves every later row
''' up by the removed row's height.
''' </summary>
Public Class CtlItem
    Private PrvRows As New ClsFastCollection

    Default Friend ReadOnly Property RowItem(ByVal ItemId As Integer)
        Get
            Return PrvRows.Item(ItemId)
        End Get
    End Property

    Friend ReadOnly Property RowCount() As Integer
        Get
            Return PrvRows.Count
        End Get
    End Property

    Friend Sub AddRow(ByVal NewItem As Control)
        If PrvRows.Count > 0 Then
            NewItem.Top = CType(PrvRows.Item(PrvRows.Count), Control).Top + CType(PrvRows.Item(PrvRows.Count), Control).Height + Me.Padding.Top
        Else
            NewItem.Top = Me.Padding.Top
            Panel1.Height = 0
        End If
        Panel1.Height += NewItem.Height
        NewItem.Width = Panel1.Width
        NewItem.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Panel1.Controls.Add(NewItem)

        'Add the object to the Collection
        PrvRows.Add(NewItem)
    End Sub

    Friend Sub RemoveRow(ByVal ItemId As Integer)
        Panel1.Height -= CType(PrvRows.Item(ItemId + 1), Control).Height
        For i As Integer = ItemId + 1 To PrvRows.Count - 1
            CType(PrvRows.Item(i + 1), Control).Top -= CType(PrvRows.Item(ItemId + 1), Control).Height
        Next i
        Panel1.Controls.Remove(PrvRows.Item(ItemId + 1))
        PrvRows.Remove(ItemId + 1)
    End Sub

    Friend Function GetLastRow() As Object
        Return PrvRows.GetLast
    End Function
End Class
