''' <summary>
''' Stacks controls vertically on the control itself and keeps them in a ClsFastCollection in the
''' same order. AddObject puts each control below the last one, separated by the top padding, or at
''' the padding when it is the first. It anchors the control left and right and wires its Click
''' event to ObjectClick. After each addition, ResizeObjects stretches every stored control to the
''' current client width. RowItem reads from that same collection by position.
''' </summary>
Public Class CtlSlider
    Private PrvRows As New ClsFastCollection

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

    End Sub

    Default Friend ReadOnly Property RowItem(ByVal ItemId As Integer)
        Get
            Return PrvRows.Item(ItemId)
        End Get
    End Property

    Friend Property RowCount() As Integer
        Get
            Return PrvRows.Count
        End Get
        Set(ByVal value As Integer)
            For Count As Integer = 1 To Me.RowCount
                AddObject(Nothing)
            Next
        End Set
    End Property

    Friend Sub AddObject(ByVal Obj As Control)
        If PrvRows.Count > 0 Then
            Obj.Top = CType(PrvRows.Item(PrvRows.Count), Control).Top + CType(PrvRows.Item(PrvRows.Count), Control).Height + Me.Padding.Top
        Else
            Obj.Top = Me.Padding.Top
        End If
        Me.Controls.Add(Obj)
        Obj.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        AddHandler Obj.Click, AddressOf ObjectClick

        'Add the object to the Collection and issue the Resize events.
        PrvRows.Add(Obj)
        ResizeObjects()
    End Sub

    Private Sub ObjectClick(ByVal sender As Object, ByVal e As System.EventArgs)
    End Sub

    Private Sub ResizeObjects()
        For Each Obj As Control In PrvRows
            Obj.Width = Me.ClientSize.Width
        Next Obj
    End Sub

End Class
