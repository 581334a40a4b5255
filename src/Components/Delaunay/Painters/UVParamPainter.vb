' Texture painter that draws a 10 by 10 checkerboard with each cell labelled by its column and row
' number, so that the UV parameter layout can be seen on the mesh. The image is m_Resolution
' pixels square, 800 by default. PromptForSettings returns True at once, which skips the base
' class's resolution prompt.
Imports System.Drawing
Imports System.Drawing.Drawing2D

Namespace Components.Delaunay.Painters
    Public Class UVParamPainter
        Inherits TexturePainter

#Region " Properties "

        Public Sub New()
            ' Replaces the base default of 500.
            Me.m_Resolution = 800
        End Sub

        Public Overrides ReadOnly Property Description() As String
            Get
                Return "UVParameter texture"
            End Get
        End Property

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "UVParameter"
            End Get
        End Property

#End Region

#Region " Methods "

        Protected Overrides Function DrawTextureImage() As Bitmap
            Dim bmp As New Bitmap(m_Resolution, m_Resolution, Imaging.PixelFormat.Format24bppRgb)
            Dim g As Graphics = Graphics.FromImage(bmp)
            g.SmoothingMode = SmoothingMode.None
            g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAliasGridFit

            ' Ten cells per side; at 800 pixels each cell is 80 pixels wide.
            Dim size As Single = m_Resolution / 10.0F
            ' The label font size is fixed and does not scale with m_Resolution.
            Dim font As System.Drawing.Font = New System.Drawing.Font("Arial", 20, FontStyle.Bold)

            g.FillRectangle(Brushes.White, New Rectangle(0, 0, m_Resolution, m_Resolution))

            Dim black As Boolean = True
            Dim u As Single
            Dim v As Single
            Dim str As String
            Dim strSize As SizeF
            ' Stopping half a cell short of the edge keeps float steps from adding an eleventh
            ' cell; at 800 the limit is 760, so u runs 0, 80, ... 720.
            For u = 0.0F To bmp.Width - 0.5F * size Step size
                For v = 0.0F To bmp.Height - 0.5F * size Step size
                    ' The column number comes from u; the row is counted from the bottom, so v = 0
                    ' is row 9; u = 160 with v = 0 gives "2,9".
                    str = String.Format("{0:0},{1:0}", u / size, (9 - (v / size)))
                    strSize = g.MeasureString(str, font)
                    If black = True Then
                        g.FillRectangle(Brushes.Black, u, v, size, size)
                        ' Centres the label within its cell using the measured text size.
                        g.DrawString(str, font, Brushes.White, u + size / 2.0F - strSize.Width / 2.0F, v + size / 2.0F - strSize.Height / 2.0F)
                    Else
                        g.DrawString(str, font, Brushes.Black, u + size / 2.0F - strSize.Width / 2.0F, v + size / 2.0F - strSize.Height / 2.0F)
                    End If

                    black = Not black
                Next
                ' Ten rows is an even count, so black is back at its start here; this extra flip
                ' makes each column begin with the opposite colour.
                black = Not black
            Next
            ' The bitmap is returned undisposed; GenerateTexture disposes it after saving.
            font.Dispose() : g.Dispose()
            Return bmp
        End Function

        Public Overrides Function PromptForSettings(ByVal construct As IPointConstructAlgorithm) As Boolean
            Return True
        End Function

#End Region

    End Class
End Namespace
