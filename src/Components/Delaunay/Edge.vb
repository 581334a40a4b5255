' Represents an undirected triangle edge as a pair of vertex indices. Matches treats an edge and
' its reverse as the same edge. CompareTo builds on Matches so that reversed pairs compare equal
' and otherwise order by their lower and then higher index.
Imports PointConstruct.RhLib.Collections
Imports System.Math
Namespace Components.Delaunay

    Public Class Edge : Implements IComparable : Implements ICopyReferenceType(Of Edge)

#Region "Members"
        ''' <summary>
        ''' Both indices start at -1, so a parameterless Edge is invalid until Father and Mother are
        ''' set.
        ''' </summary>
        Protected m_F As Integer = -1
        Protected m_M As Integer = -1
#End Region

#Region "Constructors"
        Public Sub New()

        End Sub

        Public Sub New(ByVal iFather As Integer, ByVal iMother As Integer)
            m_F = iFather
            m_M = iMother
        End Sub
#End Region

#Region "Properties"
        Public Property Father() As Integer
            Get
                Return m_F
            End Get
            Set(ByVal value As Integer)
                m_F = value
            End Set
        End Property

        Public Property Mother() As Integer
            Get
                Return m_M
            End Get
            Set(ByVal value As Integer)
                m_M = value
            End Set
        End Property

        ''' <summary>
        ''' An edge is valid only when both indices are non-negative and distinct.
        ''' </summary>
        Public ReadOnly Property IsValid() As Boolean
            Get
                If m_F < 0 OrElse m_M < 0 Then Return False
                If m_F = m_M Then Return False
                Return True
            End Get
        End Property
#End Region


#Region "Methods"


        ''' <summary>
        ''' Checks that each endpoint of iOther is one of this edge's endpoints. For example, (2,5)
        ''' matches both (2,5) and (5,2) but not (2,6).
        ''' </summary>
        Public Function Matches(ByVal iOther As Edge) As Boolean
            If iOther.Father <> m_F And iOther.Father <> m_M Then Return False
            If iOther.Mother <> m_F And iOther.Mother <> m_M Then Return False
            Return True
        End Function

#Region "IComparable Interface"
        ''' <summary>
        ''' obj must be an Edge. A reversed pair compares equal (0). Other edges are ordered by
        ''' their lower vertex index, then by their higher one, so a reversed pair sorts together.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
            Dim iOther As Edge = obj
            If Me.Matches(iOther) Then Return 0
            ' Example: (7,2) against (3,4) compares the lower ends 2 and 3 and returns -1. (2,7)
            ' against (9,2) ties on 2 and then compares 7 with 9.
            Dim hOrd As Integer = Min(m_F, m_M).CompareTo(Min(iOther.Father, iOther.Mother))
            If hOrd = 0 Then Return Max(m_F, m_M).CompareTo(Max(iOther.Father, iOther.Mother))
            Return hOrd
        End Function
#End Region


#Region "ICopyReferenceType Interface"

        ''' <summary>
        ''' Returns an independent Edge, so later changes to Father or Mother on the copy leave the
        ''' source untouched.
        ''' </summary>
        Public Function CastCopy() As Edge Implements ICopyReferenceType(Of Edge).CastCopy
            Return New Edge(m_F, m_M)
        End Function

#End Region
#End Region


    End Class

End Namespace
