' Implements the simple array over one buffer m_T, whose length is m_Capacity and whose first
' m_Count slots are the live items. Adds grow the buffer through GrowBuffer or the Capacity
' setter, and removals either shift items down or mark them with SetNull and compact them with
' RemoveFiltered through RemoveNulls. IsNull and SetNull are overridable, so subclasses can choose
' their own null marker. Every write clears m_Sorted, and only the Sort methods set it.
Namespace RhLib.Collections
    Public Class SimpleArray(Of T)
        Implements ISimpleArray(Of T)

#Region "Members"
        ''' <summary>
        ''' True only after a Sort, until the next write of any kind.
        ''' </summary>
        Protected m_Sorted As Boolean = False
        ''' <summary>
        ''' Number of live items, kept within 0..m_Capacity by the Count and Capacity setters.
        ''' </summary>
        Protected m_Count As Integer = 0
        ''' <summary>
        ''' Mirrors m_T.Length, or 0 when m_T is Nothing.
        ''' </summary>
        Protected m_Capacity As Integer = 0
        ''' <summary>
        ''' Slots from m_Count to the end are spare and may hold defaults or leftovers from earlier
        ''' removals.
        ''' </summary>
        Protected m_T() As T = Nothing
#End Region

#Region "Constructors"
        Public Sub New()
        End Sub

        Public Sub New(ByVal InitialCapacity As Integer)
            Me.Capacity = InitialCapacity
        End Sub

        ''' <summary>
        ''' The first InitialCount items start as default values of T; if the count is larger, the
        ''' capacity grows to match it.
        ''' </summary>
        Public Sub New(ByVal InitialCapacity As Integer, ByVal InitialCount As Integer)
            Me.Capacity = InitialCapacity
            Me.Count = InitialCount
        End Sub

        ''' <summary>
        ''' Sizes the buffer exactly to the other array's count, then copies item by item through
        ''' both indexers.
        ''' </summary>
        Public Sub New(ByVal iOther As ISimpleArray(Of T))
            Me.Capacity = iOther.Count
            Me.Count = iOther.Count
            For i As Integer = 0 To iOther.Count - 1
                Me(i) = iOther(i)
            Next
        End Sub
#End Region

#Region "ISimpleArray"
        '___________________________________________________________________________________________________________ISimpleArray
        Private Sub ISimpleArray_Add(ByVal nObject As T) Implements ISimpleArray(Of T).Add
            Add(nObject)
            Me.m_Sorted = False
        End Sub

        ''' <summary>
        ''' Appends at m_Count, growing first when the buffer is full, for example 4 of 4 grows to 8
        ''' before the write.
        ''' </summary>
        Public Overridable Overloads Sub Add(ByVal item As T) Implements System.Collections.Generic.ICollection(Of T).Add
            If Me.Count = Me.Capacity Then
                ' THE BUFFER IS FULL,  MUST GROW
                GrowBuffer()
            Else
                ' IT'S OK TO WORK IN TERMS OF UNRESERVED ITEMS
            End If
            Me.m_T(Me.m_Count) = item
            Me.m_Count += 1
            Me.m_Sorted = False
        End Sub
        ''' <summary>
        ''' An index at or past Count appends, so the growth logic lives in one place.
        ''' </summary>
        Public Overridable Overloads Sub Add(ByVal nObject As T, ByVal At As Integer) Implements ISimpleArray(Of T).Add
            If At >= Me.Count Then
                Add(nObject)
                Return
            End If
            If Me.Count = Me.Capacity Then
                GrowBuffer()
            Else
                ' IT'S OK TO WORK IN TERMS OF UNRESERVED ITEMS
            End If
            ' Shifts the tail up by one, last item first; for example Count 3 with At 1 moves slot
            ' 2 to 3, then slot 1 to 2, and then writes slot 1.
            For c As Integer = Me.Count To At + 1 Step -1
                Me.m_T(c) = Me.m_T(c - 1)
            Next
            Me.m_T(At) = nObject
            Me.m_Count += 1
            Me.m_Sorted = False
        End Sub
        Public Overridable Overloads Sub Add(ByVal nObjects() As T) Implements ISimpleArray(Of T).Add
            ' Grows to the exact size needed, with no spare slots, unlike GrowBuffer. Nothing to
            ' add leaves the array as it is.
            If nObjects.Length = 0 Then Return
            If (Me.Count + nObjects.Length) > Me.Capacity Then
                Me.Capacity = (Me.Count + nObjects.Length)
            End If
            nObjects.CopyTo(Me.m_T, Me.Count)
            Me.m_Count += nObjects.Length
            Me.m_Sorted = False
        End Sub
        Public Overridable Overloads Sub Add(ByVal iOther As ISimpleArray(Of T)) Implements ISimpleArray(Of T).Add
            ' Only the other array's live items, not the spare slots of its buffer.
            Dim items(iOther.Count - 1) As T
            If iOther.Count > 0 Then Array.Copy(iOther.LocalArray, items, iOther.Count)
            ' When the other array is empty, items is zero-length and Add returns without changing
            ' anything.
            Add(items)
        End Sub

        ''' <summary>
        ''' Works like Add with an index, but also clamps a negative index to 0, so the item goes to
        ''' the front.
        ''' </summary>
        Public Sub Insert(ByVal nObject As T, ByVal AtIndex As Integer) Implements ISimpleArray(Of T).Insert
            If AtIndex >= Me.Count Then
                Add(nObject)
                Return
            End If
            If Me.Count = Me.Capacity Then
                GrowBuffer()
            Else
                ' IT'S OK TO WORK IN TERMS OF UNRESERVED ITEMS
            End If
            If AtIndex < 0 Then AtIndex = 0
            For c As Integer = Me.Count To AtIndex + 1 Step -1
                Me.m_T(c) = Me.m_T(c - 1)
            Next
            Me.m_T(AtIndex) = nObject
            Me.m_Count += 1
            Me.m_Sorted = False
        End Sub

        Default Public Overridable Property At(ByVal index As Integer) As T Implements ISimpleArray(Of T).At
            Get
                Return Me.m_T(index)
            End Get
            Set(ByVal Value As T)
                Me.m_T(index) = Value
                Me.m_Sorted = False
            End Set
        End Property

        ''' <summary>
        ''' An index outside the buffer reads as the default of T, and a write to it is ignored; an
        ''' index past Count but within capacity still reads the spare slot.
        ''' </summary>
        Public Overridable Property AtSafe(ByVal index As Integer) As T Implements ISimpleArray(Of T).AtSafe
            Get
                Try
                    Return Me.m_T(index)
                Catch ex As Exception
                    Return Nothing
                End Try
            End Get
            Set(ByVal Value As T)
                Try
                    Me.m_T(index) = Value
                    Me.m_Sorted = False
                Catch ex As Exception
                End Try
            End Set
        End Property

        Public Overridable Property FirstItem() As T
            Get
                Return Me.m_T(0)
            End Get
            Set(ByVal value As T)
                Me.m_T(0) = value
                Me.m_Sorted = False
            End Set
        End Property
        Public Overridable Property LastItem() As T
            Get
                Return Me.m_T(Me.Count - 1)
            End Get
            Set(ByVal value As T)
                Me.m_T(Me.Count - 1) = value
                Me.m_Sorted = False
            End Set
        End Property
        ''' <summary>
        ''' revIndex 0 is the last item; for example Count 5 with revIndex 2 reads slot 2.
        ''' </summary>
        Public Overridable Property ItemFromEnd(ByVal revIndex As Integer) As T Implements ISimpleArray(Of T).ItemFromEnd
            Get
                Return Me.m_T(Me.Count - (revIndex + 1))
            End Get
            Set(ByVal Value As T)
                Me.m_T(Me.Count - (revIndex + 1)) = Value
                Me.m_Sorted = False
            End Set
        End Property

        ''' <summary>
        ''' Returns the buffer itself, not a copy, so writes through it bypass m_Sorted and the
        ''' length may exceed Count.
        ''' </summary>
        Public Overridable ReadOnly Property LocalArray() As T() Implements ISimpleArray(Of T).LocalArray
            Get
                Return Me.m_T
            End Get
        End Property

        ''' <summary>
        ''' Each call gets a fresh enumerator positioned before the first item.
        ''' </summary>
        Public Overridable Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of T) Implements System.Collections.Generic.IEnumerable(Of T).GetEnumerator
            Return New ISimpleArray(Of T).SimpleArrayEnumerator(Me)
        End Function

        Private Function IEnumerable_GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

        '___________________________________________________________________________________________________________End.ISimpleArray

        Protected Function RepairBookkeeping() As SimpleArray(Of T).RepairReport
            ' THIS IS USED TO REPAIR A BROKEN SIMPLE ARRAY
            Dim rp As New SimpleArray(Of T).RepairReport

            rp.CreateOldRecord(Me)

            ' Rebuilds Count and Capacity from the buffer alone, treating trailing IsNull slots as
            ' unused.
            If Me.m_T Is Nothing Then
                Me.m_Count = 0
                Me.m_Capacity = 0
            ElseIf Me.m_T.GetUpperBound(0) < 0 Then
                ' _T IS EMPTY BUT NOT THE NOTHING 
                Me.m_Count = 0
                Me.m_Capacity = 0
                Me.m_T = Nothing
            Else
                ' _T HAS AN ACTUAL CAPACITY 
                Me.m_Capacity = Me.m_T.Length

                ' FIND THE COUNT, LOOK FROM THE END
                Me.m_Count = 0
                ' Count becomes the index of the last non-null slot plus one; for example [a, b,
                ' Nothing, c, Nothing] gives Count 4, and the null in the middle stays a live
                ' item.
                For c As Integer = Me.m_Capacity - 1 To 0 Step -1
                    If Not IsNull(Me.m_T(c)) Then
                        Me.m_Count = c + 1
                        Exit For
                    End If
                Next
            End If
            rp.CreateNewRecord(Me)

            Return rp
        End Function

        Protected Overridable Sub GrowBuffer()
            ' Grows by the current capacity, with 2 at least and 1000 at most: 0 becomes 2, 2
            ' becomes 4, 4 becomes 8, 1000 becomes 2000, and after that each growth adds 1000.
            Me.Capacity += System.Math.Min(System.Math.Max(2, Me.m_Capacity), 1000)
        End Sub

        ''' <summary>
        ''' For example, Count 3 and Claim(2) returns 3 and leaves Count at 5, with slots 3 and 4
        ''' ready for the caller.
        ''' </summary>
        Public Overridable Function Claim(ByVal nAmount As Integer) As Integer Implements ISimpleArray(Of T).Claim
            Dim ValueAtIndex As Integer = Me.m_Count
            Me.Count += nAmount
            Return ValueAtIndex
        End Function

        Public Overridable Property Capacity() As Integer
            Get
                Return m_Capacity
            End Get
            Set(ByVal value As Integer)
                Me.m_Capacity = value
                ' Zero or a negative value drops the buffer entirely through Clear.
                If Me.m_Capacity <= 0 Then
                    Me.m_Capacity = 0
                    Me.Clear()
                Else
                    ' ReDim Preserve keeps the items that fit and cuts the rest, and also creates
                    ' the buffer when it was Nothing.
                    ReDim Preserve Me.m_T(Me.m_Capacity - 1)
                End If
                ' Shrinking below Count drops the items past the new end.
                Me.m_Count = System.Math.Min(Me.m_Count, Me.m_Capacity)
            End Set
        End Property
        Public Overridable Property Count() As Integer
            Get
                Return Me.m_Count
            End Get
            Set(ByVal value As Integer)
                ' Grows the buffer to exactly the requested count, not by GrowBuffer steps;
                ' lowering Count leaves the old values in the now spare slots.
                If value > Me.m_Capacity Then Me.Capacity = value
                Me.m_Count = value
            End Set
        End Property
        Private ReadOnly Property Count2() As Integer Implements System.Collections.Generic.ICollection(Of T).Count
            Get
                Return Me.m_Count
            End Get
        End Property

        ''' <summary>
        ''' Frees the buffer, so the next Add starts again from capacity 2.
        ''' </summary>
        Public Overridable Sub Clear() Implements System.Collections.Generic.ICollection(Of T).Clear
            Me.m_T = Nothing
            Me.m_Sorted = False
            Me.m_Count = 0
            Me.m_Capacity = 0
        End Sub

        Public Overridable Sub Shrink() Implements ISimpleArray(Of T).Shrink
            Me.Capacity = Me.m_Count
        End Sub

        Public Overridable Sub Reverse() Implements ISimpleArray(Of T).Reverse
            If Me.Count = 0 Then Return
            ' Trims the spare slots first, so reversing the whole buffer moves only live items;
            ' otherwise spare slots would land at the front.
            Shrink()
            Array.Reverse(Me.m_T)
            Me.m_Sorted = False
        End Sub

        Public Overridable Function Contains(ByVal item As T) As Boolean Implements System.Collections.Generic.ICollection(Of T).Contains
            If Me.m_Count = 0 Then Return False
            ' The search is limited to live slots and uses the default equality of T.
            Return (Array.IndexOf(Me.m_T, item, 0, Me.m_Count) >= 0)
        End Function

        Public Overridable Sub CopyTo(ByVal array() As T, ByVal arrayIndex As Integer) Implements System.Collections.Generic.ICollection(Of T).CopyTo
            ' MINIMIZE THE ARRAY AND THEN COPY; an empty array has nothing to copy
            If Me.m_Count = 0 Then Return
            ' After Shrink the buffer length equals Count, so copying the whole buffer copies
            ' exactly the live items.
            Shrink()
            Me.m_T.CopyTo(array, arrayIndex)
        End Sub

        Public Overridable ReadOnly Property Sorted() As Boolean
            Get
                Return Me.m_Sorted
            End Get
        End Property
        Public Overridable Overloads Sub Sort(ByVal Keys() As System.IComparable) Implements ISimpleArray(Of T).Sort
            ' A key array whose length differs from Count leaves everything unchanged without an
            ' error.
            If Keys.Length <> Me.Count Then Return
            Shrink()
            ' Sorts the keys and reorders the items to match, so the caller's Keys array ends up
            ' sorted as well.
            Array.Sort(Keys, Me.m_T)
            Me.m_Sorted = True
        End Sub
        Public Overridable Overloads Sub Sort(ByVal Comparer As System.Collections.Generic.Comparer(Of T)) Implements ISimpleArray(Of T).Sort
            ' With 0 or 1 items, nothing changes and the sorted flag is not set.
            If Me.Count < 2 Then Return
            Shrink()
            Array.Sort(Me.m_T, Comparer)
            Me.m_Sorted = True
        End Sub

        Public Overridable ReadOnly Property IsReadOnly() As Boolean Implements System.Collections.Generic.ICollection(Of T).IsReadOnly
            Get
                Return False
            End Get
        End Property

        Public Overridable Sub ReclaimLost() Implements ISimpleArray(Of T).ReclaimLost
            ' Exposes every spare slot as a live item, with whatever those slots hold.
            Me.Count = Me.m_Capacity
            Me.m_Sorted = False
        End Sub

        ' YES, REMOVES BY NULLING
        Public Overridable Function Remove(ByVal item As T) As Boolean Implements System.Collections.Generic.ICollection(Of T).Remove
            ' Every match is marked with SetNull, then one compaction pass drops all null items,
            ' including ones that were already null before the call. Each search starts past the
            ' last match, so an item equal to the null marker is counted once.
            If Me.m_Count = 0 Then Return False
            Dim c As Integer = 0
            Dim ind As Integer = -1
            Do
                ' Searches from just past the previous match to the last live slot, and the count
                ' argument keeps the search inside the first m_Count slots.
                ind = Array.IndexOf(Me.m_T, item, ind + 1, Me.m_Count - ind - 1)
                If ind < 0 Then Exit Do
                SetNull(ind)
                c += 1
            Loop
            If c = 0 Then Return False
            RemoveNulls()
            Return True
        End Function

        ''' <summary>
        ''' Shifts later items down by one; the capacity is unchanged and the freed last slot keeps
        ''' its old value.
        ''' </summary>
        Public Overridable Sub RemoveAt(ByVal index As Integer) Implements ISimpleArray(Of T).RemoveAt
            If Me.m_Count = 0 Then Return
            If index >= Me.m_Count Then Return
            If index < Me.m_Count - 1 Then
                ' NOT THE LAST ITEM
                For z As Integer = index To Me.m_Count - 2
                    Me.m_T(z) = Me.m_T(z + 1)
                Next
            End If
            Me.m_Count -= 1
        End Sub

        Public Overridable Function RemoveFiltered(ByVal iFilter As ISimpleArray(Of T).Filter) As Integer Implements ISimpleArray(Of T).RemoveFiltered
            Dim ContractAt As Integer
            Dim OldCount As Integer = Me.m_Count
            If OldCount = 0 Then Return 0
            ContractAt = 0
            ' A stable in-place compaction: items the filter rejects are copied down in order, so
            ' [a, x, b, x] with x filtered becomes a, b in slots 0 and 1.
            For FilterAt As Integer = 0 To (OldCount - 1)
                If iFilter(Me.m_T(FilterAt)) = False Then
                    Me.m_T(ContractAt) = Me.m_T(FilterAt)
                    ContractAt += 1
                End If
            Next
            ' Removing everything frees the buffer, and a partial removal trims capacity to the
            ' survivors; with no removals the buffer is left as it was and 0 is returned.
            If ContractAt = 0 Then
                Me.Clear()
                Return OldCount
            ElseIf ContractAt < OldCount Then
                Me.Capacity = ContractAt
                Return OldCount - ContractAt
            End If
            Return 0
        End Function

        '___________________________________________________________________________________________ Nullable stuff 
        Public Overridable Sub RemoveNulls() Implements ISimpleArray(Of T).RemoveNulls
            ' Uses the overridable IsNull, so subclasses that use sentinel values drop those
            ' values here.
            RemoveFiltered(AddressOf IsNull)
        End Sub

        Public Overridable Sub RemoveFirst_N_Items(ByVal N As Integer) Implements ISimpleArray(Of T).RemoveFirst_N_Items
            ' Removing as many items as exist, or more, frees the buffer.
            If N >= Me.Count Then
                Me.Clear()
                Return
            End If
            ' Moves the survivors to the front; for example Count 5 with N 2 copies slots 2..4
            ' into 0..2 and leaves Count 3, with the capacity kept.
            For i As Integer = 0 To Me.Count - N - 1
                Me.m_T(i) = Me.m_T(i + N)
            Next
            Me.Count = Me.m_Count - N
        End Sub
        Public Overridable Sub RemoveLast_N_Items(ByVal N As Integer) Implements ISimpleArray(Of T).RemoveLast_N_Items
            If N >= Me.Count Then
                Me.Clear()
                Return
            End If
            ' Only lowers Count; the capacity and the dropped values stay in the buffer.
            Me.Count = Me.m_Count - N
        End Sub

        Public Overridable Function RemoveSimilar(ByVal iOther As ISimpleArray(Of T)) As Integer Implements ISimpleArray(Of T).RemoveSimilar
            Dim iAt As Integer
            Dim c As Integer
            ' Items of this array that AreSimilar to any item of iOther are marked null, then
            ' compacted out, and the buffer is trimmed to Count. Returns how many items went.
            Dim before As Integer = Me.Count
            ' Checks every pair, so the cost is Count times iOther.Count calls to AreSimilar.
            For iAt = 0 To Me.Count - 1
                For c = 0 To iOther.Count - 1
                    If AreSimilar(Me(iAt), iOther(c)) = True Then SetNull(iAt)
                Next
            Next
            RemoveNulls()
            Shrink()
            Return before - Me.Count
        End Function
#End Region

#Region "Helper functions"
        ''' <summary>
        ''' Compares references, so items match only when both refer to the same object; subclasses
        ''' can override this to use another rule.
        ''' </summary>
        Protected Overridable Function AreSimilar(ByVal A As Object, ByVal B As Object) As Boolean
            Return (A Is B)
        End Function
        Protected Sub SwitchItems(ByVal A As Integer, ByVal B As Integer)
            Dim oA As T = Me.m_T(A)
            Me.m_T(A) = Me.m_T(B)
            Me.m_T(B) = oA
            Me.m_Sorted = False
        End Sub

        ''' <summary>
        ''' Moves within the live items only, and an index outside the valid range for the requested
        ''' direction does nothing.
        ''' </summary>
        Public Sub ItemOperation(ByVal index As Integer, ByVal op As ISimpleArray(Of T).SimpleArrayIndexOperation) Implements ISimpleArray(Of T).ItemOperation
            ' Cleared even when the index check causes an early return.
            Me.m_Sorted = False
            Select Case op
                Case ISimpleArray(Of T).SimpleArrayIndexOperation.MoveDown
                    If index >= Me.Count Then Return
                    If index <= 0 Then Return
                    SwitchItems(index, index - 1)
                Case ISimpleArray(Of T).SimpleArrayIndexOperation.MoveToBottom
                    If index >= Me.Count Then Return
                    If index <= 0 Then Return
                    ' 1. REMOVE IT
                    Dim moved As T = Me.m_T(index)
                    For c As Integer = index To 1 Step -1
                        Me.m_T(c) = Me.m_T(c - 1)
                    Next
                    Me.m_T(0) = moved
                Case ISimpleArray(Of T).SimpleArrayIndexOperation.MoveUp
                    If index >= Me.Count - 1 Then Return
                    If index < 0 Then Return
                    SwitchItems(index, index + 1)
                Case ISimpleArray(Of T).SimpleArrayIndexOperation.MoveToTop
                    If index >= Me.Count - 1 Then Return
                    If index < 0 Then Return
                    ' 1. REMOVE IT
                    Dim moved As T = Me.m_T(index)
                    For c As Integer = index To Me.Count - 2
                        Me.m_T(c) = Me.m_T(c + 1)
                    Next
                    Me.m_T(Me.Count - 1) = moved
            End Select
        End Sub

        ''' <summary>
        ''' The null test behind RemoveNulls, RemoveFiltered callers and RepairBookkeeping; numeric
        ''' subclasses override it with a sentinel value.
        ''' </summary>
        Protected Overridable Function IsNull(ByVal item As T) As Boolean
            Return item Is Nothing
        End Function

        ''' <summary>
        ''' Must write a value that IsNull reports as null, or marked items survive RemoveNulls.
        ''' </summary>
        Protected Overridable Sub SetNull(ByVal index As Integer)
            Me.m_T(index) = Nothing
        End Sub
#End Region

#Region "Collection Stuff"
        '___________________________________________________________________________________________________________ALL THE COLLECTION STUFF
        Public Overridable Function CountFiltered(ByVal iFilter As ISimpleArray(Of T).Filter) As Integer Implements ISimpleArray(Of T).CountFiltered
            Dim iCount As Integer
            ' Calls the filter once per live item, in order, and counts the True results.
            If Me.m_Count = 0 Then Return 0
            iCount = 0
            For iInstance As Integer = 0 To Me.m_Count - 1
                If iFilter(Me.m_T(iInstance)) = True Then iCount += 1
            Next
            Return iCount
        End Function
        Public Overridable Function CreateWeightArray(ByVal iWeight As ISimpleArray(Of T).Weight) As Double() Implements ISimpleArray(Of T).CreateWeightArray
            Dim Weights() As Double
            Dim At As Integer
            ' An empty array returns Nothing, not an empty array; otherwise Weights(i) is the
            ' weight of item i.
            If Me.Count = 0 Then Return Nothing
            ReDim Weights(Me.Count - 1)
            For At = 0 To Me.Count - 1
                Weights(At) = iWeight(Me(At))
            Next
            Return Weights
        End Function
#End Region

#Region "Repair Report"
        ''' <summary>
        ''' Snapshot of Count and Capacity before and after RepairBookkeeping; Message is not set
        ''' there.
        ''' </summary>
        Public Class RepairReport
            Protected m_OldCount As Integer
            Protected m_NewCount As Integer
            Protected m_OldCapacity As Integer
            Protected m_NewCapacity As Integer
            Protected m_Message As String

            Public Sub CreateOldRecord(ByVal arr As SimpleArray(Of T))
                Me.m_OldCount = arr.Count
                Me.m_OldCapacity = arr.Capacity
            End Sub
            Public Sub CreateNewRecord(ByVal arr As SimpleArray(Of T))
                Me.m_NewCount = arr.Count
                Me.m_NewCapacity = arr.Capacity
            End Sub

            Public Property Message() As String
                Get
                    Return Me.m_Message
                End Get
                Set(ByVal value As String)
                    Me.m_Message = value
                End Set
            End Property
        End Class
#End Region

    End Class
End Namespace
