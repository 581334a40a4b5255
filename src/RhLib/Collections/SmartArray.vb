' Extends the simple array to items that implement IComparable, so removal, sorting and duplicate
' detection go by CompareTo instead of by reference. Duplicate removal builds a flag array, marks
' the flagged items with SetNull and compacts them with RemoveNulls, so it depends on IsNull
' recognising what SetNull writes. The numeric subclasses supply that pair by using NaN or
' MinValue as the null marker. One side effect is that a stored NaN or MinValue counts as null and
' is dropped by any RemoveNulls-based removal.
Namespace RhLib.Collections
    Partial Public Class SmartArray(Of T As System.IComparable)
        Inherits SimpleArray(Of T)
        Implements ISmartArray(Of T)

#Region "Constructors"
        Public Sub New()
            MyBase.New()
        End Sub
        Public Sub New(ByVal InitialCapacity As Integer)
            MyBase.New(InitialCapacity)
        End Sub
        Public Sub New(ByVal InitialCapacity As Integer, ByVal InitialCount As Integer)
            MyBase.New(InitialCapacity, InitialCount)
        End Sub
        Public Sub New(ByVal iOther As ISimpleArray(Of T))
            MyBase.New(iOther)
        End Sub
#End Region

#Region "ISmartArray CompareTo based procedures"
        ''' <summary>
        ''' Unlike the base Remove, this compacts directly by CompareTo and uses no null marker; it
        ''' returns True when anything was removed, trimming the capacity, or clearing the buffer if
        ''' nothing is left.
        ''' </summary>
        Public Overrides Function Remove(ByVal item As T) As Boolean
            If Me.m_Count = 0 Then Return False
            Dim ContractAt As Integer = 0
            For FilterAt As Integer = 0 To Me.m_Count - 1
                If Me.m_T(FilterAt).CompareTo(item) <> 0 Then
                    Me.m_T(ContractAt) = Me.m_T(FilterAt)
                    ContractAt += 1
                End If
            Next
            If ContractAt = 0 Then
                Me.Clear()
                Return True
            ElseIf ContractAt < Me.m_Count Then
                Me.Capacity = ContractAt
                Return True
            End If
            Return False
        End Function

        Public Overloads Sub Sort() Implements ISmartArray(Of T).Sort
            ' Trims spare slots first, so Array.Sort orders only live items by their IComparable
            ' order.
            Shrink()
            If Me.Count = 0 Then Return
            Array.Sort(Me.m_T)
            Me.m_Sorted = True
        End Sub

        ''' <summary>
        ''' Checks every pair with CompareTo = 0. With bRemoveBoth every copy goes, otherwise the
        ''' first of each stays. Matches are marked with SetNull and dropped by RemoveNulls.
        ''' </summary>
        Public Overridable Sub RemoveDuplicates(Optional ByVal bRemoveBoth As Boolean = True) Implements ISmartArray(Of T).RemoveDuplicates
            ' One flag per live item; with no items the array is empty and both loops are skipped.
            Dim isCopy(Me.m_Count - 1) As Boolean
            For i As Integer = 0 To Me.m_Count - 2
                ' Compares every pair, so the cost grows with the square of Count; for example [3,
                ' 1, 3, 3] keeps [3, 1] without bRemoveBoth, and [1] with it.
                For j As Integer = i + 1 To Me.m_Count - 1
                    If Me.m_T(i).CompareTo(Me.m_T(j)) = 0 Then
                        isCopy(j) = True
                        If bRemoveBoth Then isCopy(i) = True
                    End If
                Next
            Next
            RemoveMarked(isCopy)
        End Sub

        ''' <summary>
        ''' Sorts if needed, then compares neighbours only, with the same rules as RemoveDuplicates.
        ''' </summary>
        Public Overridable Sub RemoveSortedDuplicates(Optional ByVal bRemoveBoth As Boolean = True) Implements ISmartArray(Of T).RemoveSortedDuplicates
            ' Depends on m_Sorted, which any write clears, so an array changed since its last Sort
            ' is sorted again here.
            If Not Me.Sorted Then Sort()
            Dim isCopy(Me.m_Count - 1) As Boolean
            For i As Integer = 1 To Me.m_Count - 1
                ' Only neighbours are compared; for example [1, 2, 2, 3] becomes [1, 2, 3], or [1,
                ' 3] with bRemoveBoth.
                If Me.m_T(i).CompareTo(Me.m_T(i - 1)) = 0 Then
                    isCopy(i) = True
                    If bRemoveBoth Then isCopy(i - 1) = True
                End If
            Next
            RemoveMarked(isCopy)
        End Sub

        ''' <summary>
        ''' Marks each flagged item with SetNull and drops them all with RemoveNulls.
        ''' </summary>
        Private Sub RemoveMarked(ByVal isCopy() As Boolean)
            For i As Integer = 0 To isCopy.Length - 1
                If isCopy(i) Then SetNull(i)
            Next
            ' Also drops any item that already equalled the null marker before the flags were
            ' applied.
            RemoveNulls()
        End Sub
#End Region

    End Class

    Public Class SmartDoubleArray
        Inherits SmartArray(Of Double)

#Region "Constructors"
        Public Sub New()
            MyBase.New()
        End Sub
        Public Sub New(ByVal InitialCapacity As Integer)
            MyBase.New(InitialCapacity)
        End Sub
        Public Sub New(ByVal InitialCapacity As Integer, ByVal InitialCount As Integer)
            MyBase.New(InitialCapacity, InitialCount)
        End Sub
        Public Sub New(ByVal iOther As SmartDoubleArray)
            MyBase.New(iOther)
        End Sub
#End Region

#Region "Double Specific"
        Protected Overrides Function IsNull(ByVal item As Double) As Boolean
            ' Uses IsNaN because NaN never compares equal to itself, so an equality test could
            ' never find the marker.
            Return (Double.IsNaN(item) = True)
        End Function
        Protected Overrides Sub SetNull(ByVal index As Integer)
            Me.m_T(index) = Double.NaN
        End Sub
#End Region

    End Class

    Public Class SmartInt32Array
        Inherits SmartArray(Of Int32)

#Region "Constructors"
        Public Sub New()
            MyBase.New()
        End Sub
        Public Sub New(ByVal InitialCapacity As Integer)
            MyBase.New(InitialCapacity)
        End Sub
        Public Sub New(ByVal InitialCapacity As Integer, ByVal InitialCount As Integer)
            MyBase.New(InitialCapacity, InitialCount)
        End Sub
        Public Sub New(ByVal iOther As SmartInt32Array)
            MyBase.New(iOther)
        End Sub
#End Region

#Region "Int32 Specific"
        ''' <summary>
        ''' Int32.MinValue serves as the null marker, so a genuine MinValue is removed by
        ''' RemoveNulls as well.
        ''' </summary>
        Protected Overrides Function IsNull(ByVal item As Int32) As Boolean
            Return (item = Int32.MinValue)
        End Function
        Protected Overrides Sub SetNull(ByVal index As Integer)
            Me.m_T(index) = Int32.MinValue
        End Sub
#End Region

    End Class

    Public Class SmartInt64Array
        Inherits SmartArray(Of Int64)

#Region "Constructors"
        Public Sub New()
            MyBase.New()
        End Sub
        Public Sub New(ByVal InitialCapacity As Integer)
            MyBase.New(InitialCapacity)
        End Sub
        Public Sub New(ByVal InitialCapacity As Integer, ByVal InitialCount As Integer)
            MyBase.New(InitialCapacity, InitialCount)
        End Sub
        Public Sub New(ByVal iOther As SmartInt64Array)
            MyBase.New(iOther)
        End Sub
#End Region

#Region "Int64 Specific"
        ''' <summary>
        ''' Int64.MinValue serves as the null marker, so a genuine MinValue is removed by
        ''' RemoveNulls as well.
        ''' </summary>
        Protected Overrides Function IsNull(ByVal item As Int64) As Boolean
            Return (item = Int64.MinValue)
        End Function
        Protected Overrides Sub SetNull(ByVal index As Integer)
            Me.m_T(index) = Int64.MinValue
        End Sub
#End Region

    End Class

    Public Class SmartSingleArray
        Inherits SmartArray(Of Single)

#Region "Constructors"
        Public Sub New()
            MyBase.New()
        End Sub
        Public Sub New(ByVal InitialCapacity As Integer)
            MyBase.New(InitialCapacity)
        End Sub
        Public Sub New(ByVal InitialCapacity As Integer, ByVal InitialCount As Integer)
            MyBase.New(InitialCapacity, InitialCount)
        End Sub
        Public Sub New(ByVal iOther As SmartSingleArray)
            MyBase.New(iOther)
        End Sub
#End Region

#Region "Single Specific"
        ''' <summary>
        ''' Uses IsNaN because NaN never compares equal to itself, so an equality test could never
        ''' find the marker.
        ''' </summary>
        Protected Overrides Function IsNull(ByVal item As Single) As Boolean
            Return (Single.IsNaN(item) = True)
        End Function
        Protected Overrides Sub SetNull(ByVal index As Integer)
            Me.m_T(index) = Single.NaN
        End Sub
#End Region

    End Class
End Namespace
