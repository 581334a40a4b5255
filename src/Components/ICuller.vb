' Declares a named, comparable culler that can be copied as an ICuller and works against a
' VertexServer. CullFaces returns an Integer, and the culler also offers a settings prompt, a
' WinForms control, a colour, a description and display-pipeline rendering.
Imports RMA.OpenNURBS
Imports System.Windows.Forms
Imports RMA.Rhino

Namespace Components
    Namespace Delaunay
        Public Interface ICuller
            Inherits INamed, IComparable, ICopyReferenceType(Of ICuller)

            Property VertexServer() As VertexServer
            Function CullFaces() As Integer
            Function PromptForSettings() As Boolean
            Function FrontEnd() As Control
            Sub RenderCuller(ByVal iPipeline As MRhinoDisplayPipeline, ByVal iPipelineAttributes As MDisplayPipelineAttributes)
            Property Colour As OnColor
            ReadOnly Property InstanceDescription() As String
        End Interface
    End Namespace
End Namespace
