' Defines a Delaunay face culler that removes triangles whose shape ratio exceeds a threshold. The
' ratio is the longest edge over the height to the opposite corner, read from Face.FaceProps.
' CullFace applies the ratio test first, then the inherited naked-edge filter. Only a face that
' passes both is handed to AddFaceToNewNakedEdgeServer and reported for culling. PromptForSettings
' edits the threshold, filter mode and iterative flag on the Rhino command line, and CastCopy
' carries those settings into a fresh instance.
Imports RMA.OpenNURBS
Imports System.Math
Imports RMA.Rhino
Imports PointConstruct.RhLib.Math
Namespace Components.Delaunay.Cullers
    Public Class RatioCuller : Inherits NakedEdgeDependantCuller

#Region "Members"
        ''' <summary>
        ''' Faces whose ratio is strictly greater than this value are culled. With the default 10, a
        ''' triangle whose longest edge is more than ten times its height qualifies.
        ''' PromptForSettings passes 1 and 100 as the bounds when editing it.
        ''' </summary>
        Protected m_RatioThreshold As Double = 10.0
#End Region

#Region "Constructors"
        ''' <summary>
        ''' A new culler starts with the Longest_Exposed filter and iterative culling on, together
        ''' with the threshold of 10 set on the field.
        ''' </summary>
        Public Sub New()
            m_Filter = NakedEdgeDependantCuller.ProcessTopologyFilter.Longest_Exposed
            m_Iterative = True
        End Sub
#End Region

#Region "Properties"
        Public Overrides ReadOnly Property Name() As String
            Get
                Return "Ratio"
            End Get
        End Property
        Public Overrides ReadOnly Property Description() As String
            Get
                Return "Cull faces by ratio"
            End Get
        End Property

        Public Overrides ReadOnly Property InstanceDescription() As String
            Get
                ' Produces text such as "Ratio:10  Filter:Longest_Exposed", because the enum is
                ' formatted by its member name.
                Return String.Format("Ratio:{0}  Filter:{1}", m_RatioThreshold, m_Filter)
            End Get
        End Property
        ''' <summary>
        ''' Builds a new RatioCuller and assigns each setting and inherited field from this one. The
        ''' colour is set channel by channel through SetRGB on the new instance's colour rather than
        ''' by assigning m_Colour.
        ''' </summary>
        Public Overrides Function CastCopy() As AbstractCuller
            Dim out As New RatioCuller
            out.m_FaceServer = m_FaceServer
            out.m_Colour.SetRGB(m_Colour.Red, m_Colour.Green, m_Colour.Blue)
            out.m_Iterative = m_Iterative
            out.m_NakedEdges = m_NakedEdges
            out.m_NewNakedEdges = m_NewNakedEdges
            out.m_RatioThreshold = m_RatioThreshold
            out.m_Filter = m_Filter
            Return out
        End Function
        Public Overrides Function FrontEnd() As System.Windows.Forms.Control
            Return Nothing
        End Function
        ''' <summary>
        ''' No bounds are applied through this property, unlike the interactive prompt.
        ''' </summary>
        Public Property RatioThreshold() As Double
            Get
                Return m_RatioThreshold
            End Get
            Set(ByVal value As Double)
                m_RatioThreshold = value
            End Set
        End Property

#End Region

#Region "Methods"

#Region "Abstract overrides"

        ''' <summary>
        ''' Ratio comes from the face's FaceProps, so ComputeProps must have run on the face
        ''' beforehand. Example with the default threshold of 10: a face with longest edge 12 and
        ''' height 1 has ratio 12 and goes on to the filter, while a face with ratio 8 is kept at
        ''' once. A degenerate face with zero height has an infinite ratio and always passes the
        ''' first test.
        ''' </summary>
        Protected Overrides Function CullFace(ByVal iFace As Face) As Boolean

            ' 1. Test face ratio
            If iFace.Props.Ratio <= m_RatioThreshold Then Return False
            ' 2. Filter face
            If Not FilterFace(iFace, m_NakedEdges) Then Return False
            ' 3. Add face's new naked edges to new naked
            AddFaceToNewNakedEdgeServer(iFace)
            ' 4. Return true
            Return True
        End Function

        ''' <summary>
        ''' Loops on a single Rhino get-option prompt until the user presses Enter, which returns
        ''' True, or cancels, which returns False. Each pass rebuilds the option list so that the
        ''' displayed ratio, filter and iterative values show any change made in the previous pass.
        ''' </summary>
        Public Overrides Function PromptForSettings() As Boolean
            Dim gOpt As New MRhinoGetOption
            gOpt.SetCommandPrompt("Ratio culler options")
            gOpt.AcceptNothing(True)
            gOpt.AcceptNumber(True)
            While (True)
                gOpt.ClearCommandOptions()
                gOpt.AddCommandOption(New MRhinoCommandOptionName("Ratio"), m_RatioThreshold)
                Dim sFilter As String = ""
                ' Longest_Exposed is shown to the user under the label "Topless".
                Select Case m_Filter
                    Case ProcessTopologyFilter.None
                        sFilter = "None"
                    Case ProcessTopologyFilter.Naked
                        sFilter = "Naked"
                    Case ProcessTopologyFilter.Longest_Exposed
                        sFilter = "Topless"
                End Select
                gOpt.AddCommandOption(New MRhinoCommandOptionName("Filter"), New MRhinoCommandOptionValue(sFilter))
                gOpt.AddCommandOptionToggle(New MRhinoCommandOptionName("Iterative"), New MRhinoCommandOptionValue("No"), New MRhinoCommandOptionValue("Yes"), m_Iterative)
                ' Typing a bare number sets the threshold directly. Choosing an option either asks
                ' for a number, advances the filter or flips the iterative flag, and then the loop
                ' shows the prompt again.
                Select Case gOpt.GetOption
                    Case Is = IRhinoGet.result.number
                        m_RatioThreshold = gOpt.Number
                        Util.Clip(m_RatioThreshold, 1, 100)
                    Case Is = IRhinoGet.result.option
                        Select Case gOpt.Option.m_english_option_name
                            Case Is = "Ratio"
                                ' Asks for a new threshold with 1.0 and 100.0 passed as its
                                ' limits.
                                RMA.Rhino.RhUtil.RhinoGetNumber("Ratio threshold", True, False, m_RatioThreshold, 1.0, 100.0)
                            Case Is = "Filter"
                                ' Each pick of Filter steps through None, Naked and
                                ' Longest_Exposed, then wraps back to None.
                                Select Case m_Filter
                                    Case ProcessTopologyFilter.None
                                        m_Filter = ProcessTopologyFilter.Naked
                                    Case ProcessTopologyFilter.Naked
                                        m_Filter = ProcessTopologyFilter.Longest_Exposed
                                    Case ProcessTopologyFilter.Longest_Exposed
                                        m_Filter = ProcessTopologyFilter.None
                                End Select
                            Case Is = "Iterative"
                                m_Iterative = Not m_Iterative
                        End Select

                    Case Is = IRhinoGet.result.cancel
                        Return False
                    ' Reached when the user accepts with nothing entered, which
                    ' AcceptNothing(True) permits.
                    Case Else '=nothing
                        Return True
                End Select
            End While
        End Function

#End Region

#End Region

    End Class
End Namespace
