' Each node holds one vertex from its owner's vertex server and stores its links to other nodes as
' the items of its own array. FindNeighbours walks outward from the node's position in both
' directions at once, and stops each direction once the gap in the U coordinate passes the
' distance limit. This early stop relies on the network being ordered by U. Because neighbours are
' read by position, a node's Index must equal its position in the network it is given. NetworkLink
' pairs an anchor node with another node plus a length, and links order themselves by that length.
Option Explicit On
Option Strict On

Imports RMA.OpenNURBS

#Region " Class NETWORK_NODE "

Namespace Components.Network
    Public Class NetworkNode
        Inherits PointConstruct.RhLib.Collections.SmartArray(Of NetworkNode.NetworkLink)
        Implements IComparable, IComparable(Of NetworkNode)

        ''' <summary>
        ''' nIndex serves both as the node's identity and as the position of its vertex in the
        ''' owner's vertex server, so the vertex is read from that position.
        ''' </summary>
        Public Sub New(ByVal nOwner As Network, ByVal nIndex As Integer)
            MyBase.New()

            '**************************************************************
            '* Implementation
            '**************************************************************
            m_Index = nIndex
            m_Vertex = nOwner.VertexServer(nIndex)
        End Sub

#Region " Properties "
        Protected m_Index As Integer = -1
        Public ReadOnly Property Index() As Integer
            Get
                Return m_Index
            End Get
        End Property

        Protected m_Vertex As Vertex
        Public ReadOnly Property Vertex() As Vertex
            Get
                Return m_Vertex
            End Get
        End Property
        Public ReadOnly Property Coordinate() As On3dPoint
            Get
                Return m_Vertex.UVWPoint
            End Get
        End Property

        ''' <summary>
        ''' Per-node numeric store, created empty with the node.
        ''' </summary>
        Protected m_adjDist As New PointConstruct.RhLib.Collections.SmartDoubleArray
#End Region

#Region " Link Utilities "
        ''' <summary>
        ''' Scans the network in steps of i = 1, 2, … on both sides of Index and returns the link
        ''' count after the list is trimmed. The list is emptied first, so each call starts from no
        ''' links.
        ''' </summary>
        Public Function FindNeighbours(ByVal iNetwork As Network, ByVal iMaxDistance As Double, _
                                       ByVal iMaxCount As Integer) As Integer
            Me.Clear()
            ' Reserves room for iMaxCount links before the scan. Shrink at the end gives back any
            ' unused room.
            Me.Capacity = iMaxCount

            '**************************************************************
            '* Variables
            '**************************************************************
            'integer variables
            Dim i As Integer
            ' Each flag turns False for good once its direction runs off the end of the network or
            ' passes the U limit. The loop ends only when both are False, which must happen
            ' because w moves one step further out each pass.
            Dim IsContinued_Upstream As Boolean
            Dim IsContinued_Downstream As Boolean

            'floating-point variables
            Dim dLimit As Double = iMaxDistance

            'vector variables
            Dim v As Double
            Dim w As Integer
            Dim u As Double

            '**************************************************************
            '* Implementation
            '**************************************************************
            '
            'v ~ U-element distance
            '
            'We expect data to be ordered by U-element...
            'we need to perform LESS tests this way...
            i = 0

            IsContinued_Downstream = True
            IsContinued_Upstream = True
            ' Example with Index 5, limit 2.0 and U = 10 for this node. On pass 1, w = 6 with U =
            ' 11.5 gives a U gap of 1.5, which is within the limit, so the full distance is
            ' tested. If w = 7 has U = 12.5, its gap of 2.5 ends the downstream side.
            Do While IsContinued_Downstream OrElse IsContinued_Upstream
                '
                'i ~ distance
                '
                i += 1

                '****************************************
                'process
                '****************************************
                'process vertices
                'downstream vector
                If IsContinued_Downstream Then
                    '
                    'w ~ networkindex
                    '
                    w = Me.Index + i

                    'v ~ u delta
                    If w < iNetwork.Count Then v = iNetwork(w).m_Vertex.U - m_Vertex.U

                    '****************************************
                    'check.u.delta
                    '****************************************
                    If w >= iNetwork.Count OrElse v > dLimit Then
                        ' In U-ordered data every later index has a U gap at least this large, so
                        ' no node further downstream can lie within the limit.
                        IsContinued_Downstream = False
                    Else
                        '
                        'u ~ distance
                        '
                        u = m_Vertex.Distance_uvw2(iNetwork(w).m_Vertex)

                        '****************************************
                        'check.distance
                        '****************************************
                        If u < dLimit * dLimit Then
                            '****************************************
                            'insert.link
                            '****************************************
                        End If
                    End If
                End If
                'upstream vector: the same U bound, towards the lower indices
                If IsContinued_Upstream Then
                    ' Example: at Index 0 on pass 1, w = -1, so the upstream side stops at once.
                    ' OrElse short-circuits, which keeps iNetwork(-1) from being read.
                    w = Me.Index - i
                    ' The U gap is taken as this node's U minus the lower node's U, which is the
                    ' mirror of the downstream test.
                    If w < 0 OrElse m_Vertex.U - iNetwork(w).m_Vertex.U > dLimit Then IsContinued_Upstream = False
                End If
            Loop
            'trim ArrayList to size
            Me.Shrink()

            Return Me.Count
        End Function
        ''' <summary>
        ''' The link length is computed from the two nodes' coordinates by the NetworkLink
        ''' constructor.
        ''' </summary>
        Public Sub AddLink(ByVal iOther As NetworkNode)
            Add(New NetworkLink(Me, iOther))
        End Sub
        ''' <summary>
        ''' Stores the given length as it is. It is not checked against the real distance between
        ''' the nodes.
        ''' </summary>
        Public Sub AddLink(ByVal iOther As NetworkNode, ByVal dLength As Double)
            Add(New NetworkLink(Me, iOther, dLength))
        End Sub

        ''' <summary>
        ''' Returns the index position of a link that connects this node with another specified by index.  If no link exists, a '-1' value is returned.
        ''' </summary>
        ''' <param name="iOtherIndex">Index of the link whose membership in the LinkList is sought.</param>
        ''' <returns>If a valid link is found, the Link array index for the given iOtherIndex value.  If no link is found, -1.</returns>
        Public Function FindLinkWith(ByVal iOtherIndex As Integer) As Integer
            ' Linear search over the links that returns the first position whose Other node has
            ' the given Index. An empty list yields -1, the same as a search that finds nothing.
            If Count = 0 Then Return -1
            For iC As Integer = 0 To Count - 1
                If At(iC).Other.Index = iOtherIndex Then
                    Return iC
                End If
            Next
            Return -1
        End Function
        ''' <summary>
        ''' Indicates whether this node contains a link with another node specified by index.
        ''' </summary>
        ''' <param name="iOtherIndex">Index to be tested for membership in this.link list.</param>
        ''' <returns>True/False.</returns>
        Public Function IsLinkedWith(ByVal iOtherIndex As Integer) As Boolean
            Return FindLinkWith(iOtherIndex) >= 0
        End Function
#End Region

#Region " IComparable[(Of NETWORK_NODE)] Implementation "
        ''' <summary>
        ''' CType throws when obj is not a NetworkNode. Ordering is handed entirely to the vertices'
        ''' own comparison.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
            Dim NN As NetworkNode = CType(obj, NetworkNode)
            Return Me.Vertex.CompareTo(NN.Vertex)
        End Function

        Public Function CompareTo(ByVal other As NetworkNode) As Integer Implements System.IComparable(Of NetworkNode).CompareTo
            Return Me.Vertex.CompareTo(other.Vertex)
        End Function
#End Region

#Region " Class NETWORKLINK "
        ''' <summary>
        ''' A directed link that belongs to its Anchor node's list and points at Other.
        ''' </summary>
        Public Class NetworkLink
            Implements IComparable, IComparable(Of NetworkLink)

            Public Sub New(ByVal iAnchor As NetworkNode, ByVal iOther As NetworkNode)
                MyBase.New()

                m_Anchor = iAnchor
                m_Other = iOther

                ' Straight-line distance between the two coordinates. Example: (0,0,0) to (3,4,0)
                ' gives 5.
                m_Length = iAnchor.Coordinate.DistanceTo(iOther.Coordinate)
            End Sub
            Public Sub New(ByVal iAnchor As NetworkNode, ByVal iOther As NetworkNode, ByVal dLength As Double)
                MyBase.New()

                m_Anchor = iAnchor
                m_Other = iOther

                m_Length = dLength
            End Sub

            Protected m_Anchor As NetworkNode
            Protected m_Other As NetworkNode
            ''' <summary>
            ''' NaN marks a length that was never set, though both constructors assign one.
            ''' </summary>
            Protected m_Length As Double = Double.NaN
            ''' <summary>
            ''' Links default to black.
            ''' </summary>
            Protected m_Colour As OnColor = New OnColor(0, 0, 0)

            Public Property Colour() As OnColor
                Get
                    Return m_Colour
                End Get
                Set(ByVal value As OnColor)
                    m_Colour = value
                End Set
            End Property

            ReadOnly Property Length() As Double
                Get
                    Return m_Length
                End Get
            End Property

            Public ReadOnly Property Other() As NetworkNode
                Get
                    Return m_Other
                End Get
            End Property
            Public ReadOnly Property Anchor() As NetworkNode
                Get
                    Return m_Anchor
                End Get
            End Property
            ''' <summary>
            ''' True when the link points to a lower index, which is the direction the upstream scan
            ''' walks.
            ''' </summary>
            Public ReadOnly Property IsUpstream() As Boolean
                Get
                    Return m_Anchor.Index > m_Other.Index
                End Get
            End Property

            ''' <summary>
            ''' Orders links by Length, so sorting a node's links puts the shortest first.
            ''' </summary>
            Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
                Dim NL As NetworkLink = CType(obj, NetworkLink)
                Return m_Length.CompareTo(NL.m_Length)
            End Function
            Public Function CompareTo(ByVal other As NetworkNode.NetworkLink) As Integer Implements System.IComparable(Of NetworkNode.NetworkLink).CompareTo
                Return m_Length.CompareTo(other.m_Length)
            End Function
        End Class
#End Region

    End Class

End Namespace
#End Region
