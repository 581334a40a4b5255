' Declares the contract for a growable array that keeps a buffer larger than its live item count,
' along with an enumerator that walks it by index. Callers add, insert, move, sort and remove
' items, and can filter or weight them with delegates. The enumerator reads Count and At through
' the interface on every step, so it follows whatever array instance it was given.
Option Explicit On 
Namespace RhLib.Collections
    Public Interface ISimpleArray(Of T)
        Inherits System.Collections.Generic.ICollection(Of T)

        ''' <summary>
        ''' Directions as handled by SimpleArray.ItemOperation: Down and Bottom move an item toward
        ''' index 0, while Up and Top move it toward the last live index.
        ''' </summary>
        Enum SimpleArrayIndexOperation As Integer
            MoveDown = 10
            MoveUp = 11
            MoveToBottom = 12
            MoveToTop = 13
        End Enum

        ''' <summary>
        ''' Reserves nAmount slots at the end and returns the index of the first one, so the caller
        ''' can fill them.
        ''' </summary>
        Function Claim(ByVal nAmount As Integer) As Integer
        ''' <summary>
        ''' Makes every slot of the buffer live, including spare slots.
        ''' </summary>
        Sub ReclaimLost()

        Sub Shrink()
        Sub Reverse()

        Sub Add(ByVal nObject As T)
        Sub Add(ByVal nObject As T, ByVal At As Integer)
        Sub Add(ByVal nObjects() As T)
        Sub Add(ByVal iOther As ISimpleArray(Of T))

        Sub Insert(ByVal nObject As T, ByVal AtIndex As Integer)

        Default Property At(ByVal index As Integer) As T

        Property AtSafe(ByVal index As Integer) As T

        Property ItemFromEnd(ByVal revIndex As Integer) As T

        ''' <summary>
        ''' The raw buffer, which may hold more slots than Count.
        ''' </summary>
        ReadOnly Property LocalArray() As T()

        '__________________________
        Sub Sort(ByVal Comparer As System.Collections.Generic.Comparer(Of T))
        Sub Sort(ByVal Keys() As System.IComparable)

        Sub ItemOperation(ByVal index As Integer, ByVal op As SimpleArrayIndexOperation)

        Sub RemoveAt(ByVal index As Integer)
        Sub RemoveFirst_N_Items(ByVal N As Integer)
        Sub RemoveLast_N_Items(ByVal N As Integer)

        Sub RemoveNulls()

        Function RemoveSimilar(ByVal iOther As ISimpleArray(Of T)) As Integer


        '__________________________

        Delegate Function Filter(ByVal local As T) As Boolean
        Function RemoveFiltered(ByVal iFilter As Filter) As Integer

        Function CountFiltered(ByVal iFilter As Filter) As Integer

        Delegate Function Weight(ByVal local As T) As Double
        Function CreateWeightArray(ByVal iWeight As Weight) As Double()

        ''' <summary>
        ''' Walks items 0 to Count-1 through At, so changes made during iteration show up in the
        ''' items returned.
        ''' </summary>
        Class SimpleArrayEnumerator
            Implements IEnumerator(Of T)


            ''' <summary>
            ''' -1 means positioned before the first item.
            ''' </summary>
            Protected m_i As Integer = -1
            Protected m_p As ISimpleArray(Of T)
            Public Sub New(ByVal instance As ISimpleArray(Of T))
                m_p = instance
            End Sub
            Public ReadOnly Property Current() As T Implements System.Collections.Generic.IEnumerator(Of T).Current
                Get
                    ' Before the first MoveNext, this returns the default value instead of reading
                    ' slot -1.
                    If m_i < 0 Then Return Nothing
                    Return m_p.At(m_i)
                End Get
            End Property

            Private ReadOnly Property Current2() As Object Implements System.Collections.IEnumerator.Current
                Get
                    Return Current
                End Get
            End Property

            Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
                m_i += 1
                ' Count is read again on each step, so items added during the walk are reached.
                If m_i >= m_p.Count Then Return False
                Return True
            End Function

            Public Sub Reset() Implements System.Collections.IEnumerator.Reset
                m_i = -1
            End Sub

            Private disposedValue As Boolean = False        ' To detect redundant calls

            ' IDisposable
            Protected Overridable Sub Dispose(ByVal disposing As Boolean)
                ' Only records the call; the enumerator holds no resources.
                Me.disposedValue = True
            End Sub

            Public Sub Dispose() Implements IDisposable.Dispose
                Dispose(True)
                GC.SuppressFinalize(Me)
            End Sub

        End Class

    End Interface

End Namespace
