' User control that edits an AreaCuller. Assigning Culler copies its threshold, iterative flag and
' topology filter into the controls, and adds every face area from its FaceServer to the
' histogram. Afterwards each control's change handler writes its value back to that same culler
' unless the shared m_Loading flag shows the setter is still filling the controls. The handlers
' use m_Culler directly, so Culler must be set before any control changes.
Namespace Components.Delaunay.Cullers
Partial Public Class AreaCullerFrontEnd
    Inherits System.Windows.Forms.UserControl

#Region "Properties"

    Protected m_Culler As AreaCuller
    Public Property Culler() As AreaCuller
        Get
            Return m_Culler
        End Get
        Set(ByVal value As AreaCuller)
            m_Culler = value
            m_Loading = True
            Try
                ' A threshold that cannot become a Decimal, or that falls outside the control's
                ' Minimum to Maximum range, throws here, and the catch shows 0 instead.
                Me.numThreshold.Value = Convert.ToDecimal(m_Culler.AreaThreshold)
            Catch exception As Exception
                Me.numThreshold.Value = 0
            End Try
            Me.chkIterative.Checked = m_Culler.Iterative
            ' The index order 0 to 3 must match boxFilter_SelectedIndexChanged; any other filter
            ' value leaves the selection as it was.
            Select Case m_Culler.Filter
                Case NakedEdgeDependantCuller.ProcessTopologyFilter.None
                    Me.boxFilter.SelectedIndex = 0
                Case NakedEdgeDependantCuller.ProcessTopologyFilter.Naked
                    Me.boxFilter.SelectedIndex = 1
                Case NakedEdgeDependantCuller.ProcessTopologyFilter.Longest_Exposed
                    Me.boxFilter.SelectedIndex = 2
                Case NakedEdgeDependantCuller.ProcessTopologyFilter.Multiple_Exposed
                    Me.boxFilter.SelectedIndex = 3
            End Select
            ' Each face contributes its area as one histogram sample.
            Me.AreaHistogram.BarCount = 20
            For i As Integer = 0 To m_Culler.FaceServer.Count - 1
                Me.AreaHistogram.AddValue(m_Culler.FaceServer(i).Props.Area)
            Next
            m_Loading = False
        End Set
    End Property
    ''' <summary>
    ''' True while the setter fills the controls, so their change events do not write back.
    ''' </summary>
    Protected m_Loading As Boolean

    Private Sub numThreshold_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles numThreshold.ValueChanged
        If m_Loading Then Return
        m_Culler.AreaThreshold = Convert.ToDouble(numThreshold.Value)
    End Sub

    Private Sub chkIterative_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkIterative.CheckedChanged
        If m_Loading Then Return
        m_Culler.Iterative = chkIterative.Checked
    End Sub

    Private Sub boxFilter_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles boxFilter.SelectedIndexChanged
        If m_Loading Then Return
        ' Any other index, such as -1 for no selection, leaves Filter unchanged.
        Select Case boxFilter.SelectedIndex
            Case 0 : m_Culler.Filter = NakedEdgeDependantCuller.ProcessTopologyFilter.None
            Case 1 : m_Culler.Filter = NakedEdgeDependantCuller.ProcessTopologyFilter.Naked
            Case 2 : m_Culler.Filter = NakedEdgeDependantCuller.ProcessTopologyFilter.Longest_Exposed
            Case 3 : m_Culler.Filter = NakedEdgeDependantCuller.ProcessTopologyFilter.Multiple_Exposed
        End Select
    End Sub

#End Region

End Class
End Namespace
