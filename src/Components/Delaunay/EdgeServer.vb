' Extends the generic SmartArray of Edges with duplicate removal that treats reversed edges as
' equal, and adds a deep copy. Both removal methods first set the doomed entries to Nothing and
' then compact the array in a single RemoveNulls call.
Imports System.Math
Imports PointConstruct.RhLib.Collections

Namespace Components.Delaunay
    Public Class EdgeServer : Inherits SmartArray(Of Edge)
        Implements ICopyReferenceType(Of EdgeServer)

        ''' <summary>
        ''' Runs a quadratic scan in which each surviving edge is paired with the first later edge
        ''' it matches. The earlier edge is nulled, and with bRemoveBoth the later one is nulled
        ''' too. For (1,2),(3,4),(2,1) the default leaves only (3,4), while bRemoveBoth False leaves
        ''' (3,4),(2,1). Three copies of one edge leave one copy either way.
        ''' </summary>
        Public Overrides Sub RemoveDuplicates(Optional ByVal bRemoveBoth As Boolean = True)
            Dim C1, C2 As Integer
            If m_Count > 1 Then
                For C1 = 0 To m_Count - 2
                    If m_T(C1) IsNot Nothing Then ' not already nulled
                        For C2 = C1 + 1 To m_Count - 1
                            If m_T(C2) IsNot Nothing Then ' ditto
                                If m_T(C1).Matches(m_T(C2)) Then
                                    m_T(C1) = Nothing
                                    If Not bRemoveBoth Then Exit For
                                    m_T(C2) = Nothing
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                Next
            End If
            RemoveNulls()
        End Sub

        ''' <summary>
        ''' Sorts first so that matching edges sit next to each other, then compares only
        ''' neighbours. A pair nulled at i is skipped at i+1 because that slot is already Nothing.
        ''' Three copies of one edge therefore leave one copy whichever bRemoveBoth is.
        ''' </summary>
        Public Overrides Sub RemoveSortedDuplicates(Optional ByVal bRemoveBoth As Boolean = True)
            If Not Sorted Then Sort()
            If m_Count > 1 Then
                For i As Integer = 0 To m_Count - 2
                    If m_T(i) IsNot Nothing AndAlso m_T(i + 1) IsNot Nothing AndAlso m_T(i).Matches(m_T(i + 1)) Then
                        m_T(i) = Nothing
                        If bRemoveBoth Then m_T(i + 1) = Nothing
                    End If
                Next
            End If
            RemoveNulls()
        End Sub


#Region "ICopyReferenceType Interface"

        ''' <summary>
        ''' The copy gets its own array of the same length and a new Edge for every non-null slot.
        ''' An empty server returns without allocating an array.
        ''' </summary>
        Public Function CastCopy() As EdgeServer Implements ICopyReferenceType(Of EdgeServer).CastCopy
            Dim sCopy As New EdgeServer
            sCopy.m_Capacity = m_Capacity : sCopy.m_Count = m_Count : sCopy.m_Sorted = m_Sorted
            If Count = 0 Then Return sCopy
            sCopy.m_T = New Edge(m_T.GetUpperBound(0)) {}
            For i As Integer = 0 To m_T.GetUpperBound(0)
                If m_T(i) IsNot Nothing Then sCopy.m_T(i) = m_T(i).CastCopy
            Next
            Return sCopy
        End Function

#End Region

    End Class

End Namespace
