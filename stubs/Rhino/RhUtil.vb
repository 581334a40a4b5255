' Stand-in for the CAD host's SDK (RMA.Rhino.RhUtil): the application and the one-call getters
' and geometry helpers.
Imports RMA.OpenNURBS

Namespace Rhino

    ''' <summary>
    ''' The one-call getters wrap the stub getters, and the geometry helpers read faces as corner
    ''' loops and curves as polylines. Rhino works on any curve or surface.
    ''' </summary>
    Public Module RhUtil
        Private ReadOnly s_App As New MRhinoApp()

        Public Function RhinoApp() As MRhinoApp
            Return s_App
        End Function

        ''' <summary>
        ''' Enter keeps value and succeeds; a typed integer within the limits replaces it.
        ''' </summary>
        Public Function RhinoGetInteger(ByVal prompt As String, ByVal bAcceptNothing As Boolean, ByRef value As Integer, Optional ByVal lower As Integer = Integer.MinValue, Optional ByVal upper As Integer = Integer.MaxValue) As IRhinoCommand.result
            Dim getter As New MRhinoGetInteger()
            getter.SetCommandPrompt(prompt)
            getter.SetDefaultInteger(value)
            getter.SetLowerLimit(lower) : getter.SetUpperLimit(upper)
            Select Case getter.GetInteger()
                Case IRhinoGet.result.number
                    value = CInt(getter.Number())
                    Return IRhinoCommand.result.success
                Case IRhinoGet.result.[nothing]
                    Return IRhinoCommand.result.success
                Case Else
                    Return IRhinoCommand.result.cancel
            End Select
        End Function

        ''' <summary>
        ''' Enter keeps value and succeeds; a typed number within the limits replaces it. Zero is
        ''' refused unless bAcceptZero.
        ''' </summary>
        Public Function RhinoGetNumber(ByVal prompt As String, ByVal bAcceptNothing As Boolean, ByVal bAcceptZero As Boolean, ByRef value As Double, Optional ByVal lower As Double = Double.NegativeInfinity, Optional ByVal upper As Double = Double.PositiveInfinity) As IRhinoCommand.result
            Dim getter As New MRhinoGetNumber()
            getter.SetCommandPrompt(prompt)
            getter.SetDefaultNumber(value)
            getter.SetLowerLimit(lower) : getter.SetUpperLimit(upper)
            Do
                Select Case getter.GetNumber()
                    Case IRhinoGet.result.number
                        If getter.Number() = 0.0 AndAlso Not bAcceptZero Then
                            RhinoCommandLine.WriteLine("Number must not be zero.")
                            Continue Do
                        End If
                        value = getter.Number()
                        Return IRhinoCommand.result.success
                    Case Else
                        Return IRhinoCommand.result.cancel
                End Select
            Loop
        End Function

        ''' <summary>
        ''' Writes the picked point into point.
        ''' </summary>
        Public Function RhinoGetPoint(ByVal prompt As String, ByVal bAcceptNothing As Boolean, ByVal point As On3dPoint) As IRhinoCommand.result
            Dim getter As New MRhinoGetPoint()
            getter.SetCommandPrompt(prompt)
            getter.AcceptNothing(bAcceptNothing)
            Select Case getter.GetPoint()
                Case IRhinoGet.result.point
                    point.Set(getter.Point().x, getter.Point().y, getter.Point().z)
                    Return IRhinoCommand.result.success
                Case IRhinoGet.result.[nothing]
                    Return IRhinoCommand.result.[nothing]
                Case Else
                    Return IRhinoCommand.result.cancel
            End Select
        End Function

        ''' <summary>
        ''' Least-squares plane: through the centroid, normal along the direction of least spread.
        ''' </summary>
        Public Function RhinoFitPlaneToPoints(ByVal pts As On3dPointArray, ByVal plane As OnPlane, ByVal bbox As OnBoundingBox) As Integer
            If pts.Count < 3 Then Return 1
            Dim c As New On3dPoint(0, 0, 0)
            For Each p As On3dPoint In pts : c.Set(c.x + p.x / pts.Count, c.y + p.y / pts.Count, c.z + p.z / pts.Count) : Next
            Dim m(2, 2) As Double
            For Each p As On3dPoint In pts
                Dim d() As Double = {p.x - c.x, p.y - c.y, p.z - c.z}
                For r As Integer = 0 To 2
                    For k As Integer = 0 To 2 : m(r, k) += d(r) * d(k) : Next
                Next
            Next
            Dim vectors(,) As Double = SymmetricEigenvectors(m)
            Dim smallest As Integer = 0
            For i As Integer = 1 To 2
                If m(i, i) < m(smallest, smallest) Then smallest = i
            Next
            Dim normal As New On3dVector(vectors(0, smallest), vectors(1, smallest), vectors(2, smallest))
            Dim fitted As New OnPlane(c, normal)
            plane.origin = fitted.origin : plane.xaxis = fitted.xaxis : plane.yaxis = fitted.yaxis : plane.zaxis = fitted.zaxis
            Return 0
        End Function
        ''' <summary>
        ''' Jacobi rotations: a becomes diagonal (the eigenvalues), the result's columns the vectors.
        ''' </summary>
        Private Function SymmetricEigenvectors(ByVal a(,) As Double) As Double(,)
            Dim v(,) As Double = {{1, 0, 0}, {0, 1, 0}, {0, 0, 1}}
            For sweep As Integer = 1 To 50
                For p As Integer = 0 To 1
                    For q As Integer = p + 1 To 2
                        If Math.Abs(a(p, q)) < 1.0E-15 Then Continue For
                        Dim theta As Double = 0.5 * Math.Atan2(2 * a(p, q), a(q, q) - a(p, p))
                        Dim cs As Double = Math.Cos(theta), sn As Double = Math.Sin(theta)
                        For k As Integer = 0 To 2
                            Dim akp As Double = a(k, p), akq As Double = a(k, q)
                            a(k, p) = cs * akp - sn * akq : a(k, q) = sn * akp + cs * akq
                        Next
                        For k As Integer = 0 To 2
                            Dim apk As Double = a(p, k), aqk As Double = a(q, k)
                            a(p, k) = cs * apk - sn * aqk : a(q, k) = sn * apk + cs * aqk
                        Next
                        For k As Integer = 0 To 2
                            Dim vkp As Double = v(k, p), vkq As Double = v(k, q)
                            v(k, p) = cs * vkp - sn * vkq : v(k, q) = sn * vkp + cs * vkq
                        Next
                    Next
                Next
            Next
            Return v
        End Function

        ''' <summary>
        ''' One planar face on the four corners, in their order.
        ''' </summary>
        Public Function RhinoCreate1FaceBrepFromPoints(ByVal corners() As On3dPoint) As OnBrep
            Dim brep As New OnBrep()
            brep.AddPlanarFace(corners)
            brep.JoinEdges(0.0)
            Return brep
        End Function

        ''' <summary>
        ''' Joins the faces that share edges into connected pieces. A face side that another face's
        ''' corner splits (a T-junction) is split there first, so the pieces meet edge to edge.
        ''' </summary>
        Public Function RhinoJoinBreps(ByVal breps() As OnBrep, ByRef joined() As OnBrep, ByVal tolerance As Double) As Boolean
            ' Each face is rebuilt as a planar face from its corner loop, so any curved surface or
            ' trim on the input is lost. Rhino joins breps of any surface type and keeps their
            ' faces.
            Dim all As OnBrep = JoinedFaces(breps, tolerance)
            Dim pieceOf(all.m_F.Count - 1) As Integer
            For f As Integer = 0 To all.m_F.Count - 1 : pieceOf(f) = f : Next
            Dim root As Func(Of Integer, Integer) = Function(f)
                                                        While pieceOf(f) <> f : f = pieceOf(f) : End While
                                                        Return f
                                                    End Function
            For Each edge As OnBrepEdge In all.m_E
                For k As Integer = 1 To edge.m_ti.Count - 1
                    pieceOf(root(all.m_F.IndexOf(all.m_T(edge.m_ti(k)).Face))) = root(all.m_F.IndexOf(all.m_T(edge.m_ti(0)).Face))
                Next
            Next
            Dim pieces As New Dictionary(Of Integer, OnBrep)
            For f As Integer = 0 To all.m_F.Count - 1
                Dim r As Integer = root(f)
                If Not pieces.ContainsKey(r) Then pieces(r) = New OnBrep()
                pieces(r).AddPlanarFace(all.m_F(f).m_Loop)
            Next
            For Each piece As OnBrep In pieces.Values : piece.JoinEdges(tolerance) : Next
            joined = New List(Of OnBrep)(pieces.Values).ToArray()
            Return True
        End Function
        Public Function RhinoJoinBreps(ByVal breps() As OnBrep, ByVal tolerance As Double) As OnBrep
            Return JoinedFaces(breps, tolerance)
        End Function
        Private Function JoinedFaces(ByVal breps() As OnBrep, ByVal tolerance As Double) As OnBrep
            Dim loops As New List(Of List(Of On3dPoint))
            For Each b As OnBrep In breps
                If b Is Nothing Then Continue For
                For Each f As OnBrepFace In b.m_F : loops.Add(New List(Of On3dPoint)(f.m_Loop)) : Next
            Next
            Dim result As New OnBrep()
            For Each faceLoop As List(Of On3dPoint) In loops
                Dim split As New List(Of On3dPoint)
                For k As Integer = 0 To faceLoop.Count - 1
                    Dim a As On3dPoint = faceLoop(k), b As On3dPoint = faceLoop((k + 1) Mod faceLoop.Count)
                    Dim side As New OnLine(a, b)
                    Dim inner As New SortedList(Of Double, On3dPoint)
                    For Each other As List(Of On3dPoint) In loops
                        For Each p As On3dPoint In other
                            Dim t As Double = OnUtil.ON_DotProduct(p - a, b - a) / OnUtil.ON_DotProduct(b - a, b - a)
                            If t > 0 AndAlso t < 1 AndAlso side.PointAt(t).DistanceTo(p) <= Math.Max(tolerance, 0.000000001) AndAlso p.DistanceTo(a) > tolerance AndAlso p.DistanceTo(b) > tolerance AndAlso Not inner.ContainsKey(t) Then inner.Add(t, p)
                        Next
                    Next
                    split.Add(a)
                    split.AddRange(inner.Values)
                Next
                result.AddPlanarFace(split)
            Next
            result.JoinEdges(Math.Max(tolerance, 0.000000001))
            Return result
        End Function

        ''' <summary>
        ''' A planar face for each closed polyline curve; False when none of them is one.
        ''' </summary>
        Public Function RhinoMakePlanarBreps(ByVal curves() As OnCurve, ByRef breps() As OnBrep) As Boolean
            Dim faces As New List(Of OnBrep)
            For Each c As OnCurve In curves
                Dim pl As New OnPolyline()
                ' Only closed polylines with at least three distinct corners become faces here,
                ' each on its own. Rhino also takes closed arcs and freeform planar curves, and it
                ' turns curves nested inside others into holes.
                If c Is Nothing OrElse Not c.IsClosed OrElse c.IsPolyline(pl) < 4 Then Continue For
                Dim face As New OnBrep()
                face.AddPlanarFace(pl.ToArray().Take(pl.Count - 1))
                face.JoinEdges(0.0)
                faces.Add(face)
            Next
            breps = If(faces.Count = 0, Nothing, faces.ToArray())
            Return faces.Count > 0
        End Function

        ''' <summary>
        ''' Chains curves whose ends meet within the tolerance into polylines; False when a curve is
        ''' not straight-sided.
        ''' </summary>
        Public Function RhinoMergeCurves(ByVal curves() As OnCurve, ByRef merged() As OnCurve, ByVal tolerance As Double, ByVal bPreserveDirection As Boolean) As Boolean
            Dim pieces As New List(Of List(Of On3dPoint))
            For Each c As OnCurve In curves
                Dim pl As New OnPolyline()
                ' Any curve that is not a polyline makes the whole call fail here, while Rhino
                ' merges curves of any kind. bPreserveDirection is ignored: pieces are reversed
                ' whenever their ends meet the wrong way.
                If c.IsPolyline(pl) = 0 Then Return False
                pieces.Add(New List(Of On3dPoint)(pl.ToArray()))
            Next
            Dim chains As New List(Of OnCurve)
            While pieces.Count > 0
                Dim chain As List(Of On3dPoint) = pieces(0)
                pieces.RemoveAt(0)
                Dim grown As Boolean = True
                While grown
                    grown = False
                    For i As Integer = 0 To pieces.Count - 1
                        Dim p As List(Of On3dPoint) = pieces(i)
                        If chain(chain.Count - 1).DistanceTo(p(0)) <= tolerance Then
                            chain.AddRange(p.Skip(1))
                        ElseIf chain(chain.Count - 1).DistanceTo(p(p.Count - 1)) <= tolerance Then
                            p.Reverse() : chain.AddRange(p.Skip(1))
                        ElseIf chain(0).DistanceTo(p(p.Count - 1)) <= tolerance Then
                            chain.InsertRange(0, p.Take(p.Count - 1))
                        ElseIf chain(0).DistanceTo(p(0)) <= tolerance Then
                            p.Reverse() : chain.InsertRange(0, p.Take(p.Count - 1))
                        Else
                            Continue For
                        End If
                        pieces.RemoveAt(i)
                        grown = True
                        Exit For
                    Next
                End While
                Dim merge As New OnPolyline()
                For Each point As On3dPoint In chain : merge.Append(point) : Next
                chains.Add(New OnPolylineCurve(merge))
            End While
            merged = chains.ToArray()
            Return True
        End Function

        ''' <summary>
        ''' The host's colour picker; on OK the chosen colour is written into color.
        ''' </summary>
        Public Function RhinoColorDialog(ByVal owner As Windows.Forms.IWin32Window, ByVal color As OnColor, Optional ByVal bIncludeButtonColors As Boolean = False) As Boolean
            ' This stub shows the standard Windows Forms colour dialog instead of Rhino's own, and
            ' it ignores bIncludeButtonColors.
            Using dialog As New Windows.Forms.ColorDialog()
                dialog.Color = Drawing.Color.FromArgb(color.Red, color.Green, color.Blue)
                If dialog.ShowDialog(owner) <> Windows.Forms.DialogResult.OK Then Return False
                color.SetRGB(dialog.Color.R, dialog.Color.G, dialog.Color.B)
                Return True
            End Using
        End Function
    End Module

End Namespace
