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
            ' NumericUpDown throws outside its Minimum and Maximum (0 to 100 here, since none are
            ' set), and non-finite areas cannot convert, so such thresholds show as 0.
            Try
                Me.numThreshold.Value = Convert.ToDecimal(m_Culler.AreaThreshold)
            Catch exception As Exception
                Me.numThreshold.Value = 0
            End Try
            Me.chkIterative.Checked = m_Culler.Iterative
            ' Indices follow the designer's item order: "Extrovert" is Longest_Exposed and
            ' "Exposed" is Multiple_Exposed.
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
            ' Replaces the designer's 10 bars.
            Me.AreaHistogram.BarCount = 20
            For i As Integer = 0 To m_Culler.FaceServer.Count - 1
                Me.AreaHistogram.AddValue(m_Culler.FaceServer(i).Props.Area)
            Next
        End Set
    End Property

#End Region

End Class
End Namespace
