' Marks chosen parameter values on picked curves with numbered text dots. RunCommand asks for one
' or more curves and then for an analysis, and holds the choice as a CurveAnalysis delegate. Each
' analysis maps a curve to an array of curve parameters, and a dot labelled with its index is
' added at the curve point for each one. Equal segments gives the parameters of evenly spaced
' arc-length fractions, the knot vector gives its distinct knot values, and discontinuities gives
' the parameters where C1 continuity breaks.
Imports RMA.Rhino
Imports RMA.Rhino.RhUtil
Imports RMA.OpenNURBS

Namespace Plugin
Public Class CurveKnotAnalysis
  Inherits MRhinoTestCommand

  Protected Delegate Function CurveAnalysis(ByVal crv As IOnCurve) As Double()

  Public Overrides Function CommandUUID() As System.Guid
    Return New System.Guid("{27132724-a7ea-46d7-a989-e6b2bd87990d}")
  End Function

  Public Overrides Function EnglishCommandName() As String
    Return "CurveKnotAnalysis"
  End Function

  Overrides Function RunCommand(ByVal context As IRhinoCommandContext) As IRhinoCommand.result
    Dim get_curve As New MRhinoGetObject
    get_curve.SetCommandPrompt("Pick a curve")
    get_curve.SetGeometryFilter(IRhinoGetObject.GEOMETRY_TYPE_FILTER.curve_object)
    get_curve.EnablePreSelect(True)
    get_curve.AcceptNothing(True)
    ' Minimum 1 and maximum 0 allow any number of curves, but at least one. Accepting nothing lets
    ' Enter through, and Enter is then treated as cancel.
    If get_curve.GetObjects(1, 0) <> IRhinoGet.result.object Then Return IRhinoCommand.result.cancel

    Dim get_analysis As New MRhinoGetOption
    get_analysis.SetCommandPrompt("Curve analysis type")
    get_analysis.AcceptNothing(True)
    get_analysis.AddCommandOption(New MRhinoCommandOptionName("EqualSegments"))
    get_analysis.AddCommandOption(New MRhinoCommandOptionName("KnotVector"))
    get_analysis.AddCommandOption(New MRhinoCommandOptionName("Discontinuities"))

    Dim current_analysis As CurveAnalysis
    Select Case get_analysis.GetOption
      Case IRhinoGet.result.option
        Select Case get_analysis.Option.m_english_option_name
          Case "EqualSegments"
            current_analysis = AddressOf EqualSegmentAnalysis
          Case "KnotVector"
            current_analysis = AddressOf KnotVectorAnalysis
          ' Any option other than the first two, Discontinuities included, selects the
          ' discontinuity analysis. Enter or cancel ends the command.
          Case Else
            current_analysis = AddressOf CurveDiscontinuityAnalysis
        End Select
      Case Else
        Return IRhinoCommand.result.cancel
    End Select

    Dim crvID As Integer
    For crvID = 0 To get_curve.ObjectCount - 1
      Dim current_crv As IOnCurve = get_curve.Object(crvID).Curve
      Dim results As Double() = current_analysis(current_crv)
      ' Nothing from an analysis means no dots for that curve, not an error.
      If Not results Is Nothing Then
        Dim I As Integer
        For I = 0 To results.GetUpperBound(0)
          Dim text_dot As New MRhinoTextDot
          text_dot.SetPoint(current_crv.PointAt(results(I)))
          text_dot.SetTextString(String.Format("{0}", I))
          RhinoApp.ActiveDoc.AddObject(text_dot)
        Next
      End If
    Next

    RhinoApp.ActiveDoc.Regen()
    Return IRhinoCommand.result.success
  End Function

#Region "components"
  ' Equal segment analysis.
  ' This is simply a matter of breaking the curve into segments
  ' of equal parameter range.
  '
  Protected Function EqualSegmentAnalysis(ByVal crv As IOnCurve) As Double()
    ' Builds the 101 fractions 0.00, 0.01, up to 1.00 and lets the curve turn them into
    ' parameters, so the dots split the curve into 100 pieces of equal length.
    If crv Is Nothing Then Return Nothing

    Dim length As Double
    crv.GetLength(length)

    Dim divided_parameters As Double() = Nothing
    Dim num_subdivisions As Integer = -1
    Dim next_param As Double = 0.0

    ' Generate the params
    Do
      num_subdivisions += 1
      ReDim Preserve divided_parameters(num_subdivisions)
      divided_parameters(num_subdivisions) = next_param
      ' Counted, not summed, so rounding cannot push the last step past 1.0.
      next_param = (num_subdivisions + 1) / 100.0
    Loop While next_param <= 1.0

    Dim normalized_arc_length_points As Double() = Nothing
    ' Returns Nothing if the curve cannot convert the fractions.
    If Not crv.GetNormalizedArcLengthPoints(divided_parameters, normalized_arc_length_points) Then Return Nothing

    Return normalized_arc_length_points
  End Function

  ' Knot vector analysis.
  ' This is a matter of actually accessing the underlying knot structure of the Nurb form
  ' of a curve to get the multiple knots.
  Protected Function KnotVectorAnalysis(ByVal crv As IOnCurve) As Double()
    If crv Is Nothing Then Return Nothing

    Dim nurbs_form As New OnNurbsCurve

    ' Getting the nurib form is actually a bit of an expense...
    If crv.GetNurbForm(nurbs_form) = 0 Then Return Nothing

    ' Knot values never decrease, so skipping any value equal to the last kept one leaves each
    ' distinct value once: knots 0,0,0,1,2,2,3,3,3 give 0,1,2,3. previous_knot starts as NaN,
    ' which equals nothing, so the first knot is always kept.
    Dim knot_array As Double() = Nothing
    Dim previous_knot As Double = Double.NaN
    Dim knot_index As Integer = -1
    For I As Integer = 0 To nurbs_form.KnotCount - 1
      If (nurbs_form.Knot(I) = previous_knot) Then Continue For
      knot_index += 1
      ReDim Preserve knot_array(knot_index)
      knot_array(knot_index) = nurbs_form.Knot(I)
      previous_knot = nurbs_form.Knot(I)
    Next

    If (knot_index < 0) Then Return Nothing
    Return knot_array
  End Function

  ' Discontinuity analysis
  '
  Protected Function CurveDiscontinuityAnalysis(ByVal crv As IOnCurve) As Double()
    ' Let's try curve discontinuities
    Dim crv_domain As OnInterval = crv.Domain
    ' Each call searches from t to the end of the domain and, on success, moves t to the break it
    ' found, so the next search starts from there.
    Dim t As Double = crv_domain.Min
    Dim dc1_breaks As Double() = Nothing
    Dim num_dc1_breaks As Integer = -1
    Do While crv.GetNextDiscontinuity( _
          IOn.continuity.C1_continuous, t, crv_domain.Max, t)
      num_dc1_breaks += 1
      ReDim Preserve dc1_breaks(num_dc1_breaks)
      dc1_breaks(num_dc1_breaks) = t
    Loop

    ' A domain with no C1 break gives Nothing.
    If num_dc1_breaks < 0 Then Return Nothing
    Return dc1_breaks
  End Function
#End Region
End Class
End Namespace
