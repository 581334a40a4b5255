' Builds the 2D convex hull of the points in a VertexServer as a closed OnPolyline, using only x
' and y. The constructor stores the server and runs ComputeConvexHull at once, so Hull is ready
' right after construction. Replacing VertexServer later leaves Hull as it was until
' ComputeConvexHull is called again. Fewer than three points give an empty polyline and exactly
' three give their triangle. More points run a Jarvis march, where CrossProduct picks each turn
' and DotProduct breaks ties between collinear points.
Imports RMA.OpenNURBS
Imports RMA.Rhino

Namespace Components.ConvexHull
Public Class ConvexHull

    Protected m_VertexServer As VertexServer
    Protected m_Hull As OnPolyline

#Region "Constructors"

    Public Sub New(ByVal vServer As VertexServer)
        m_VertexServer = vServer
        ComputeConvexHull()
    End Sub

#End Region

#Region "Internal operations"

    ''' <summary>
    ''' Z component of (B−A)×(C−A) in the xy plane. Its sign tells which side of line A→B point C
    ''' lies on, and zero means collinear; for example A=(0,0), B=(1,0), C=(0,1) gives 1.
    ''' </summary>
    Protected Function CrossProduct(ByVal A As On3dPoint, ByVal B As On3dPoint, ByVal C As On3dPoint) As Double

        Return (B.x - A.x) * (C.y - A.y) - (C.x - A.x) * (B.y - A.y)

    End Function

    ''' <summary>
    ''' Dot product of (B−A) and (C−A). With B equal to C, as ComputeConvexHull calls it, this is
    ''' the squared distance from A to B; for example A=(0,0), B=C=(3,4) gives 25.
    ''' </summary>
    Protected Function DotProduct(ByVal A As On3dPoint, ByVal B As On3dPoint, ByVal C As On3dPoint) As Double

        Return (B.x - A.x) * (C.x - A.x) + (B.y - A.y) * (C.y - A.y)

    End Function

#End Region

#Region "Properties"

    Public Property VertexServer() As VertexServer
        Get
            Return m_VertexServer
        End Get
        Set(ByVal value As VertexServer)
            m_VertexServer = value
        End Set
    End Property

    ReadOnly Property Hull() As OnPolyline
        Get
            Return m_Hull
        End Get
    End Property

#End Region

    Public Sub ComputeConvexHull()

        ' A new polyline is made on every call, so recomputing drops the previous hull.
        m_Hull = New OnPolyline()

        Select Case m_VertexServer.Count

            Case 0, 1, 2
                Return

            ' The three points are taken in stored order and closed, with no check of orientation
            ' or collinearity.
            Case 3
                m_Hull.Append(VertexServer(0).UVWPoint)
                m_Hull.Append(VertexServer(1).UVWPoint)
                m_Hull.Append(VertexServer(2).UVWPoint)
                m_Hull.Append(VertexServer(0).UVWPoint)
                Return

            Case Else

                ' Jarvis march
                ' Find the leftmost point, the lowest of these
                Dim iStartVertex As Integer = 0
                ' Start at the vertex with the smallest U, with ties going to the smaller V; such
                ' an extreme point always lies on the hull.
                For i As Integer = 1 To VertexServer.Count - 1
                    If VertexServer(i).U < VertexServer(iStartVertex).U Then
                        iStartVertex = i
                    ElseIf VertexServer(i).U = VertexServer(iStartVertex).U AndAlso
                           VertexServer(i).V < VertexServer(iStartVertex).V Then
                        iStartVertex = i
                    End If
                Next

                ' Marks vertices already placed on the hull so later scans skip them. The start
                ' vertex stays unmarked until the march picks it again, which is what ends the
                ' loop.
                Dim bWasFound(VertexServer.Count - 1) As Boolean
                Dim iCurrentVertex As Integer = iStartVertex

                Do

                    Dim iTestVertex As Integer = -1
                    Dim iCrossProduct As Double

                    ' Each scan looks for the vertex that no other remaining vertex lies beyond,
                    ' seen from the current vertex; the first eligible index seeds iTestVertex.
                    For i As Integer = 0 To VertexServer.Count - 1

                        If bWasFound(i) = True Or i = iCurrentVertex Then
                            Continue For
                        End If

                        If iTestVertex = -1 Then
                            iTestVertex = i
                            Continue For
                        End If

                        ' A is candidate i, B is the current vertex and C is the test vertex, and
                        ' a negative result makes i the new test vertex. For example, with current
                        ' (0,0) and test (1,0), i=(1,-1) gives -1 and replaces it, while i=(1,1)
                        ' gives 1 and does not.
                        iCrossProduct = CrossProduct(VertexServer(i).UVWPoint,
                                                       VertexServer(iCurrentVertex).UVWPoint,
                                                       VertexServer(iTestVertex).UVWPoint)
                        ' When i is collinear with the current and test vertices, the one farther
                        ' from the current vertex wins by squared distance, so points lying inside
                        ' a hull edge are passed over.
                        If iCrossProduct = 0 Then
                            If DotProduct(VertexServer(iCurrentVertex).UVWPoint,
                                            VertexServer(i).UVWPoint,
                                            VertexServer(i).UVWPoint) >
                                DotProduct(VertexServer(iCurrentVertex).UVWPoint,
                                            VertexServer(iTestVertex).UVWPoint,
                                            VertexServer(iTestVertex).UVWPoint) Then
                                iTestVertex = i
                            End If
                        ElseIf iCrossProduct < 0 Then
                            iTestVertex = i
                        End If

                    Next

                    ' The winner becomes the next hull corner, and marking it keeps it out of
                    ' every later scan.
                    iCurrentVertex = iTestVertex
                    bWasFound(iCurrentVertex) = True
                    m_Hull.Append(New On3dPoint(VertexServer(iCurrentVertex).UVWPoint))

                    ' Coming back to the start ends the march with the start as the last corner;
                    ' the first corner found is then appended again to close the polyline.
                    If iCurrentVertex = iStartVertex Then
                        Exit Do
                    End If

                Loop

                ' close the hull
                m_Hull.Append(m_Hull.First)
                Return


        End Select

    End Sub

End Class
End Namespace
