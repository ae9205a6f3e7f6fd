''' <summary>
''' Keeps objects, each with an optional string key, in a doubly linked list addressed by 1-based
''' position. It also keeps one shared cursor, so positional reads near the last position touched
''' take few steps. Add appends at the tail. Item, Remove, GetFirst, GetLast, GetNext and the
''' class's own IEnumerator members all use that same cursor, so mixing them changes where the next
''' step starts. Removing a node unlinks it and flags it invalid, and a cursor left on it restarts
''' from the first item on GetNext or a positional read. GetEnumerator hands out a separate cursor,
''' so For Each loops do not share position with the rest.
''' </summary>
Friend Class ClsFastCollection
	Implements System.Collections.IEnumerator
	Implements System.Collections.IEnumerable
	
	''' <summary>
	''' One list node; PrecNodo and NextNodo are Nothing at the ends. A removed node keeps both
	''' links, so a cursor standing on it can still follow NextNodo to its old successor, and
	''' IsInvalid tells the cursor code that the node has left the list.
	''' </summary>
	Private Class PrvNodo
		Friend ObjRef As Object = New Object
		Friend NextNodo As PrvNodo = Nothing
		Friend PrecNodo As PrvNodo = Nothing
		Friend KeyString As String = ""
		Friend IsInvalid As Boolean = False
	End Class
	
	Private FirstItem As PrvNodo
	Private LastItem As PrvNodo
	Private ItemCount As Integer
	''' <summary>
	''' The shared cursor is built with Me, so it reads FirstItem, LastItem and ItemCount directly
	''' and always sees the current ends of the list.
	''' </summary>
	Private PrvEnumerator As New PrvClsEnumerator(Me)
	
	Friend Sub New()
		ItemCount = 0
		FirstItem = Nothing
		LastItem = Nothing
	End Sub
	
	''' <summary>
	''' Appends in constant time; the first node added also becomes FirstItem. Items added here keep
	''' the default KeyString.
	''' </summary>
	Friend Sub Add(ByVal Obj As Object)
		Dim Item As PrvNodo
		Item = New PrvNodo
		If FirstItem Is Nothing Then FirstItem = Item
		Item.ObjRef = Obj
		If Not LastItem Is Nothing Then
			LastItem.NextNodo = Item
			Item.PrecNodo = LastItem
		End If
		LastItem = Item
		ItemCount = ItemCount + 1
	End Sub
	''' <summary>
	''' Keys are not checked for duplicates, so several nodes may share a key; Remove(Key) takes
	''' only the first of them in list order.
	''' </summary>
	Friend Sub Add(ByVal Obj As Object, ByVal Key As String)
		Dim Item As PrvNodo
		Item = New PrvNodo
		If FirstItem Is Nothing Then FirstItem = Item
		Item.ObjRef = Obj
		Item.KeyString = Key
		If Not LastItem Is Nothing Then
			LastItem.NextNodo = Item
			Item.PrecNodo = LastItem
		End If
		LastItem = Item
		ItemCount = ItemCount + 1
	End Sub

	Friend Function GetFirst() As Object
		Return PrvEnumerator.GetFirst
	End Function
	Friend Function GetLast() As Object
		Return PrvEnumerator.GetLast
	End Function
	Friend Function GetNext() As Object
		Return PrvEnumerator.GetNext
	End Function

	''' <summary>
	''' Finds the node with the positional lookup, which leaves the shared cursor on it; flagging it
	''' invalid afterwards makes the next GetNext or positional read restart from the first item. An
	''' Index outside 1 to Count finds no node and nothing changes.
	''' </summary>
	Friend Sub Remove(ByVal Index As Integer)
		Dim Item As PrvNodo
		Item = PrvEnumerator(Index)
		If Item Is Nothing Then Exit Sub
		' With a single item both this check and the next one hold, so FirstItem and LastItem both
		' become Nothing.
		If Index = 1 Then
			FirstItem = FirstItem.NextNodo
		End If
		If Index = ItemCount Then
			LastItem = LastItem.PrecNodo
		End If
		If Not Item.PrecNodo Is Nothing Then Item.PrecNodo.NextNodo = Item.NextNodo
		If Not Item.NextNodo Is Nothing Then Item.NextNodo.PrecNodo = Item.PrecNodo
		Item.IsInvalid = True
		Item = Nothing
		ItemCount = ItemCount - 1
	End Sub
	''' <summary>
	''' Scans from the first item with the shared cursor, so any position held by GetNext or Item is
	''' lost; the cursor ends on the removed node, or unset when no key matches.
	''' </summary>
	Friend Sub Remove(ByVal Key As String)
		Dim Item As PrvNodo
		PrvEnumerator.Reset()
		If Not PrvEnumerator.MoveNext() Then Exit Sub
		Do
			Item = PrvEnumerator.CurrNodo
			If Item.KeyString = Key Then
				If Item Is FirstItem Then FirstItem = Item.NextNodo
				If Item Is LastItem Then LastItem = Item.PrecNodo
				If Not Item.PrecNodo Is Nothing Then Item.PrecNodo.NextNodo = Item.NextNodo
				If Not Item.NextNodo Is Nothing Then Item.NextNodo.PrecNodo = Item.PrecNodo
				Item.IsInvalid = True
				Item = Nothing
				ItemCount = ItemCount - 1
				Exit Sub
			End If
		Loop While PrvEnumerator.MoveNext()
	End Sub

    ''' <summary>
    ''' 1-based; returns Nothing for a position outside 1 to Count, which cannot be told apart from
    ''' a stored Nothing. Reading positions in ascending order costs one step each, because the
    ''' cursor stays on the last position read.
    ''' </summary>
    Default Friend ReadOnly Property Item(ByVal ItemId As Integer) As Object
        Get
            Item = PrvEnumerator.Item(ItemId)
        End Get
    End Property
	Friend ReadOnly Property Count() As Integer
		Get
			Count = ItemCount
		End Get
    End Property
    ''' <summary>
    ''' Each call gives a new cursor that starts before the first item and is independent of the
    ''' shared one, so nested For Each loops do not disturb each other or GetNext.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator _
    Implements System.Collections.IEnumerable.GetEnumerator
        Return New PrvClsEnumerator(Me)
    End Function
    ''' <summary>
    ''' Reset, Current and MoveNext let the collection itself be walked with the shared cursor, the
    ''' same one that GetNext, Item and Remove move.
    ''' </summary>
    Friend Sub Reset() _
    Implements System.Collections.IEnumerator.Reset
        PrvEnumerator.Reset()
    End Sub
    Friend ReadOnly Property Current() As Object _
    Implements System.Collections.IEnumerator.Current
        Get
            Return PrvEnumerator.Current
        End Get
    End Property
    Friend Function MoveNext() As Boolean _
    Implements System.Collections.IEnumerator.MoveNext
        Return PrvEnumerator.MoveNext()
    End Function

    Private Class PrvClsEnumerator
        Implements System.Collections.IEnumerator


        Friend Sub New(ByVal FastCollectionRef As ClsFastCollection)
            BaseRef = FastCollectionRef
            Reset()
        End Sub

        Private BaseRef As ClsFastCollection
        Private CurrItem As PrvNodo
        ''' <summary>
        ''' 1-based position of CurrItem, or -1 while no node is current.
        ''' </summary>
        Private CurrItemId As Integer

        ''' <summary>
        ''' GetFirst and GetLast place the cursor at an end so that GetNext continues from there; on
        ''' an empty list they return Nothing and leave the cursor unset.
        ''' </summary>
        Friend Function GetFirst() As Object
            CurrItem = BaseRef.FirstItem
            CurrItemId = 1
            If CurrItem Is Nothing Then CurrItemId = -1 : Return Nothing
            Return (CurrItem.ObjRef)
        End Function
        Friend Function GetLast() As Object
            CurrItem = BaseRef.LastItem
            CurrItemId = BaseRef.ItemCount
            If CurrItem Is Nothing Then CurrItemId = -1 : Return Nothing
            Return (CurrItem.ObjRef)
        End Function
        Friend Function GetNext() As Object
            ' After its node was removed, after the end or after Reset, the cursor continues from
            ' the first item.
            If CurrItem Is Nothing OrElse CurrItem.IsInvalid Then
                CurrItem = BaseRef.FirstItem
                CurrItemId = 1
            Else
                CurrItem = CurrItem.NextNodo
                CurrItemId += 1
            End If
            ' Returns Nothing past the last item, the same value a stored Nothing gives, so
            ' callers cannot tell the end from a Nothing element.
            If CurrItem Is Nothing Then CurrItemId = -1 : Return Nothing
            Return (CurrItem.ObjRef)
        End Function

        ''' <summary>
        ''' Starts from whichever of the first item, the last item or the current cursor looks
        ''' closest. Example: with Count 10, cursor at 9 and ItemId 3, DistanceFromCursor is 6 and
        ''' DistanceFromLast is 7, so the walk goes two steps from the first item.
        ''' </summary>
        Default Friend ReadOnly Property GetNodoId(ByVal ItemId As Integer) As PrvNodo
            Get
                ' A cursor that was never placed, or was Reset, counts as standing on the first
                ' item.
                If CurrItem Is Nothing Then
                    CurrItem = BaseRef.FirstItem
                    If CurrItem Is Nothing Then Return Nothing
                    CurrItemId = 1
                End If
                ' The cursor sits on a removed node whose position no longer matches CurrItemId,
                ' so it is moved back to the first item before distances are measured.
                If CurrItem.IsInvalid Then
                    GetFirst()
                    If CurrItem Is Nothing Then Return Nothing
                End If
                Dim DistanceFromLast As Integer
                Dim DistanceFromCursor As Integer
                DistanceFromLast = BaseRef.ItemCount - ItemId
                DistanceFromCursor = System.Math.Abs(ItemId - CurrItemId)

                ' ItemId stands for the walk length from the first item, and every walk below
                ' stops at the target or on running off an end. An ItemId outside 1 to Count
                ' always runs off an end, returns Nothing and leaves the cursor unset. For
                ' example, ItemId 0 with Count 5 takes the walk from the first item, which counts
                ' up from 1 and never meets 0.
                If ItemId < DistanceFromCursor Then
                    If ItemId < DistanceFromLast Then
                        '  Go First
                        CurrItem = BaseRef.FirstItem
                        CurrItemId = 1
                        Do
                            If CurrItemId = ItemId Or CurrItem Is Nothing Then Exit Do
                            CurrItem = CurrItem.NextNodo
                            CurrItemId += 1
                        Loop
                        If CurrItem Is Nothing Then Return Nothing
                        Return (CurrItem)
                    Else
                        '  Go Last
                        CurrItem = BaseRef.LastItem
                        CurrItemId = BaseRef.ItemCount
                        Do
                            If CurrItemId = ItemId Or CurrItem Is Nothing Then Exit Do
                            CurrItem = CurrItem.PrecNodo
                            CurrItemId -= 1
                        Loop
                        If CurrItem Is Nothing Then Return Nothing
                        Return (CurrItem)
                    End If
                ElseIf DistanceFromCursor < DistanceFromLast Then
                    '  go from here
                    If CurrItemId < ItemId Then
                        ' Example: Count 10, cursor at 5 and ItemId 7 give DistanceFromCursor 2
                        ' and DistanceFromLast 3, so the walk goes two steps forward from the
                        ' cursor.
                        Do
                            If CurrItemId = ItemId Or CurrItem Is Nothing Then Exit Do
                            CurrItem = CurrItem.NextNodo
                            CurrItemId += 1
                        Loop
                        If CurrItem Is Nothing Then Return Nothing
                        Return (CurrItem)
                    Else
                        ' Walks back from the cursor; a target equal to the cursor position
                        ' returns the current node with no steps.
                        Do While CurrItemId <> ItemId And Not CurrItem Is Nothing
                            CurrItem = CurrItem.PrecNodo
                            CurrItemId -= 1
                        Loop
                        If CurrItem Is Nothing Then Return Nothing
                        Return (CurrItem)
                    End If
                Else
                    '  Go Last
                    CurrItem = BaseRef.LastItem
                    ' Also taken when the cursor and the last item are equally far, and for any
                    ' ItemId above Count, whose DistanceFromLast is negative.
                    CurrItemId = BaseRef.ItemCount
                    Do
                        If CurrItemId = ItemId Or CurrItem Is Nothing Then Exit Do
                        CurrItem = CurrItem.PrecNodo
                        CurrItemId -= 1
                    Loop
                    If CurrItem Is Nothing Then Return Nothing
                    Return (CurrItem)
                End If
            End Get
        End Property

        Friend ReadOnly Property Item(ByVal ItemId As Integer) As Object
            Get
                Dim ItemNodo As PrvNodo
                ItemNodo = GetNodoId(ItemId)
                If ItemNodo Is Nothing Then Return Nothing
                Return (ItemNodo.ObjRef)
            End Get
        End Property
        ''' <summary>
        ''' Lets Remove(Key) reach the node under the cursor to unlink it.
        ''' </summary>
        Friend ReadOnly Property CurrNodo() As PrvNodo
            Get
                Return CurrItem
            End Get
        End Property
        Friend Sub Reset() _
        Implements System.Collections.IEnumerator.Reset
            CurrItem = Nothing
            ' -1 with no node means Current returns Nothing until MoveNext places the cursor on
            ' the first item.
            CurrItemId = -1
        End Sub

        Friend ReadOnly Property Current() As Object _
        Implements System.Collections.IEnumerator.Current
            Get
                If CurrItem Is Nothing Then Return Nothing
                Return (CurrItem.ObjRef)
            End Get
        End Property
        ''' <summary>
        ''' Does not look at IsInvalid, so from a removed node it follows the retained NextNodo.
        ''' After it returns False the cursor is unset, so another call starts again from the first
        ''' item.
        ''' </summary>
        Friend Function MoveNext() As Boolean _
        Implements System.Collections.IEnumerator.MoveNext
            If CurrItem Is Nothing Then
                CurrItem = BaseRef.FirstItem
                CurrItemId = 1
            Else
                CurrItem = CurrItem.NextNodo
                CurrItemId += 1
            End If
            If CurrItem Is Nothing Then CurrItemId = -1 : Return (False)
            Return (True)
        End Function
    End Class
End Class
