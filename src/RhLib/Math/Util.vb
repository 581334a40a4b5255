Imports RMA.OpenNURBS
Imports System.Math
Imports RMA.Rhino

Namespace RhLib.Math
    Public Module Util

#Region "Clipping"

        ''' <summary>
        ''' Max is applied after Min, so when Min &gt; Max the result is always Min.
        ''' </summary>
        Public Sub Clip(ByRef Value As Single, ByVal Min As Single, ByVal Max As Single)
            Value = System.Math.Min(Value, Max)
            Value = System.Math.Max(Value, Min)
        End Sub

        Public Sub Clip(ByRef Value As Double, ByVal Min As Double, ByVal Max As Double)
            Value = System.Math.Min(Value, Max)
            Value = System.Math.Max(Value, Min)
        End Sub

        Public Sub Clip(ByRef Value As Int32, ByVal Min As Int32, ByVal Max As Int32)
            Value = System.Math.Min(Value, Max)
            Value = System.Math.Max(Value, Min)
        End Sub

        Public Sub Clip(ByRef Value As Int64, ByVal Min As Int64, ByVal Max As Int64)
            Value = System.Math.Min(Value, Max)
            Value = System.Math.Max(Value, Min)
        End Sub

        Public Sub Clip(ByRef Value As Byte, ByVal Min As Byte, ByVal Max As Byte)
            Value = System.Math.Min(Value, Max)
            Value = System.Math.Max(Value, Min)
        End Sub

#End Region

#Region "Vector Calculations"

        ''' <summary>
        ''' This is a right-handed cross product. Swapping A and B flips the sign of the result.
        ''' </summary>
        Public Function CrossProduct(ByVal A As On3fVector, ByVal B As On3fVector) As On3fVector
            Return New On3fVector(A.y * B.z - A.z * B.y, A.z * B.x - A.x * B.z, A.x * B.y - A.y * B.x)
        End Function

        Public Function UnitCrossProduct(ByVal A As On3fVector, ByVal B As On3fVector) As On3fVector
            Dim C As On3fVector = CrossProduct(A, B)
            C.Unitize()
            Return C
        End Function

        Public Function CrossProduct(ByVal A As On3dVector, ByVal B As On3dVector) As On3dVector
            Return New On3dVector(A.y * B.z - A.z * B.y, A.z * B.x - A.x * B.z, A.x * B.y - A.y * B.x)
        End Function

        Public Function UnitCrossProduct(ByVal A As On3dVector, ByVal B As On3dVector) As On3dVector
            Dim C As On3dVector = CrossProduct(A, B)
            C.Unitize()
            Return C
        End Function

        Public Function Angle_Apex(ByVal A As On3dVector, ByVal B As On3dVector) As Double
            'Given two vectors this function will reflect vector B against vector A, creating an isosceles triangle. 
            'Then it will calculate the length of the non-equal length side of this triangle and return it's apex angle

            Dim A2 As New On3dVector(A)
            Dim B2 As New On3dVector(B)

            'First we need to unitize A and B
            A2.Unitize()
            B2.Unitize()

            Dim RootTerm As Double = _
            ((A2.x - B2.x) * (A2.x - B2.x)) + _
            ((A2.y - B2.y) * (A2.y - B2.y)) + _
            ((A2.z - B2.z) * (A2.z - B2.z))

            ' Matching directions give a zero chord. Returning here also avoids dividing by zero
            ' below.
            If RootTerm = 0 Then
                Return 0
            End If

            RootTerm = System.Math.Sqrt(RootTerm)
            RootTerm *= 0.5

            ' The half chord of unit vectors is the sine of half the apex angle.
            Return 2 * System.Math.Asin(System.Math.Min(RootTerm, 1.0))
        End Function

        Public Function Angle_DotProduct(ByVal A As On3dVector, ByVal B As On3dVector) As Double
            'Given two vectors this function returns the angle between them, using the dot product of their unitized forms.

            Dim A2 As New On3dVector(A)
            Dim B2 As New On3dVector(B)

            'First we need to unitize A and B
            A2.Unitize()
            B2.Unitize()

            Dim CosAngle As Double = OnUtil.ON_DotProduct(A2, B2)
            ' The result is in radians, from 0 for the same direction to PI for opposite ones.
            Return Acos(CosAngle)

        End Function

#End Region

#Region "Color shading"
        ''' <summary>
        ''' Each channel is summed as a fraction, and nothing here clamps it. For example, 0.75 +
        ''' 0.5 asks SetFractionalRGB for 1.25.
        ''' </summary>
        Public Function AddOnColor(ByVal A As OnColor, ByVal B As OnColor) As OnColor
            Dim C As New RMA.OpenNURBS.OnColor
            C.SetFractionalRGB(A.FractionRed + B.FractionRed, A.FractionGreen + B.FractionGreen, A.FractionBlue + B.FractionBlue)
            Return C
        End Function

        Public Function MultiplyOnColor(ByVal A As OnColor, ByVal B As OnColor) As OnColor
            Dim C As New RMA.OpenNURBS.OnColor
            C.SetFractionalRGB(A.FractionRed * B.FractionRed, A.FractionGreen * B.FractionGreen, A.FractionBlue * B.FractionBlue)
            Return C
        End Function

        ''' <summary>
        ''' Channels can go below 0 here, and nothing here clamps them.
        ''' </summary>
        Public Function SubtractOnColor(ByVal A As OnColor, ByVal B As OnColor) As OnColor
            Dim C As New RMA.OpenNURBS.OnColor
            C.SetFractionalRGB(A.FractionRed - B.FractionRed, A.FractionGreen - B.FractionGreen, A.FractionBlue - B.FractionBlue)
            Return C
        End Function

        Public Function ClipMinOnColor(ByVal A As OnColor, ByVal B As OnColor) As OnColor
            Dim C As New RMA.OpenNURBS.OnColor
            C.SetFractionalRGB(System.Math.Min(A.FractionRed, B.FractionRed), System.Math.Min(A.FractionGreen, B.FractionGreen), System.Math.Min(A.FractionBlue, B.FractionBlue))
            Return C
        End Function

        Public Function ClipMaxOnColor(ByVal A As OnColor, ByVal B As OnColor) As OnColor
            Dim C As New RMA.OpenNURBS.OnColor
            C.SetFractionalRGB(System.Math.Max(A.FractionRed, B.FractionRed), System.Math.Max(A.FractionGreen, B.FractionGreen), System.Math.Max(A.FractionBlue, B.FractionBlue))
            Return C
        End Function

        Public Function DefaultLightDirection() As On3dVector
            ' Each component becomes 1/sqrt(3), about 0.577.
            Dim V As New On3dVector(1, 1, 1)
            V.Unitize()
            Return V
        End Function

        ''' <summary>
        ''' Shades a colour based on the cosine of the angle between the Normal and the Light.
        ''' </summary>
        ''' <param name="iColor">This should be a copy of a color prior to shading (that is, not the current display color).</param>
        ''' <param name="iNormal">The normal of the surface to shade.</param>
        ''' <param name="Strength">The strength of the shading.  By default, we use 100% lambert shading (e.g. color * cos(angle)), but you can specify anothe percentage (where 0 = no shading, and 1 = 100%) of shading.</param>
        ''' <remarks></remarks>
        Public Sub LambertShadeColor(ByVal iColor As OnColor, ByVal iNormal As On3dVector, Optional ByVal Strength As Double = 1)
            ' Static locals are built once and shared by every call, so nothing may change them.
            Static lShiny As New OnColor(255, 255, 255)
            Static lLight As On3dVector = DefaultLightDirection()

            LambertShadeColor(iColor, iNormal, lLight, lShiny, Strength)
        End Sub

        ''' <summary>
        ''' Shades a colour based on the cosine of the angle between the Normal and the Light.
        ''' </summary>
        ''' <param name="iColor">This should be a copy of a color prior to shading (that is, not the current display color).</param>
        ''' <param name="iNormal">The normal of the surface to shade.</param>
        ''' <param name="iLight">The light vector direction.</param>
        ''' <param name="Strength">The strength of the shading.  By default, we use 100% lambert shading (e.g. color * cos(angle)), but you can specify anothe percentage (where 0 = no shading, and 1 = 100%) of shading.</param>
        ''' <remarks></remarks>
        Public Sub LambertShadeColor(ByVal iColor As OnColor, ByVal iNormal As On3dVector, ByVal iLight As On3dVector, Optional ByVal Strength As Double = 1)
            Static lShiny As New OnColor(255, 255, 255)
            LambertShadeColor(iColor, iNormal, iLight, lShiny, Strength)
        End Sub

        ''' <summary>
        ''' iColor is changed in place through SetFractionalRGB. This is why callers should pass a
        ''' copy and not the displayed colour.
        ''' </summary>
        Public Sub LambertShadeColor(ByVal iColor As OnColor, ByVal iNormal As On3dVector, ByVal iLight As On3dVector, ByVal iLightColor As OnColor, Optional ByVal Strength As Double = 1)
            'determine the angle between the two
            'then change the colour based on that angle (adding any light color, standard lambert algorithm).

            'so first let's get the original color's fractional RGB values.
            Dim R As Double = iColor.FractionRed
            Dim G As Double = iColor.FractionGreen
            Dim B As Double = iColor.FractionBlue

            'first to get the angle
            Dim ANormalToLight As Double = Angle_Apex(iNormal, iLight)

            ' In this branch the original colour is only scaled by 1 - Strength and no light is
            ' added. Strength 1 gives black and Strength 0.3 keeps 70%.
            If ANormalToLight >= PI Then
                'we have a negative angle, so use the same core code, but reverse the strength.
                Strength = 1 - Strength

                'and then do what we need to do for both.
                iColor.SetFractionalRGB(R * Strength, G * Strength, B * Strength)
                Exit Sub
            End If

            'otherwise - the angle is within shading range.
            'scale this angle down so that any angle between 0 and 180 is between 0 and 1.
            ANormalToLight = ANormalToLight / PI

            'scale the strength by how far the normal faces the light: an angle of 0 gets all of
            'Strength, an angle near 1 almost none
            Strength *= (1 - ANormalToLight)

            'and then do what we need to do for both.
            iColor.SetFractionalRGB(R + (iLightColor.FractionRed * Strength), G + (iLightColor.FractionGreen * Strength), B + (iLightColor.FractionBlue * Strength))
        End Sub

        ''' <summary>
        ''' Shades a colour based on the distance between the Normal and the Light.
        ''' </summary>
        ''' <param name="iColor">This should be a copy of a color prior to shading (that is, not the current display color).</param>
        ''' <param name="iNormal">The normal of the surface to shade.</param>
        ''' <param name="Strength">The strength of the effect.  Should be between 0 and 1, 1 being maximum.</param>
        ''' <remarks></remarks>
        Public Sub FalloffShadeColor(ByVal iColor As OnColor, ByVal iNormal As On3fVector, Optional ByVal Strength As Double = 0.2)
            ' These statics are created once and shared across calls. They are separate from the
            ' statics in the other overloads.
            Static lShiny As New OnColor(255, 255, 255)
            Static lLight As On3dVector = DefaultLightDirection()

            FalloffShadeColor(iColor, iNormal, lLight, lShiny, Strength)
        End Sub

        ''' <summary>
        ''' Shades a colour based on the distance between the Normal and the Light.
        ''' </summary>
        ''' <param name="iColor">This should be a copy of a color prior to shading (that is, not the current display color).</param>
        ''' <param name="iNormal">The normal of the surface to shade.</param>
        ''' <param name="Strength">The strength of the effect.  Should be between 0 and 1, 1 being maximum.</param>
        ''' <remarks></remarks>
        Public Sub FalloffShadeColor(ByVal iColor As OnColor, ByVal iNormal As On3dVector, Optional ByVal Strength As Double = 0.2)
            Static lShiny As New OnColor(255, 255, 255)
            Static lLight As On3dVector = DefaultLightDirection()

            FalloffShadeColor(iColor, iNormal, lLight, lShiny, Strength)
        End Sub

        ''' <summary>
        ''' Shades a colour based on the distance between the Normal and the Light.
        ''' </summary>
        ''' <param name="iColor">This should be a copy of a color prior to shading (that is, not the current display color).</param>
        ''' <param name="iNormal">The normal of the surface to shade.</param>
        ''' <param name="iLight">The light vector direction.</param>
        ''' <param name="Strength">The strength of the effect.  Should be between 0 and 1, 1 being maximum.</param>
        ''' <remarks></remarks>
        Public Sub FalloffShadeColor(ByVal iColor As OnColor, ByVal iNormal As On3dVector, ByVal iLight As On3dVector, Optional ByVal Strength As Double = 0.2)
            Static lShiny As New OnColor(255, 255, 255)

            FalloffShadeColor(iColor, iNormal, iLight, lShiny, Strength)
        End Sub

        ''' <summary>
        ''' Shades a colour based on the distance between the Normal and the Light.
        ''' </summary>
        ''' <param name="iColor">This should be a copy of a color prior to shading (that is, not the current display color).</param>
        ''' <param name="iNormal">The normal of the surface to shade.</param>
        ''' <param name="iLight">The light vector direction.</param>
        ''' <param name="Strength">The strength of the effect.  Should be between 0 and 1, 1 being maximum.</param>
        ''' <remarks></remarks>
        Public Sub FalloffShadeColor(ByVal iColor As OnColor, ByVal iNormal As On3fVector, ByVal iLight As On3dVector, Optional ByVal Strength As Double = 0.2)
            Static lShiny As New OnColor(255, 255, 255)

            FalloffShadeColor(iColor, iNormal, iLight, lShiny, Strength)
        End Sub

        ''' <summary>
        ''' iColor is changed in place, so callers should pass a copy.
        ''' </summary>
        Public Sub FalloffShadeColor(ByVal iColor As OnColor, ByVal iNormal As On3fVector, ByVal iLight As On3dVector, ByVal iLightColor As OnColor, Optional ByVal Strength As Double = 0.2)
            'FalloffShadeColor algorithm:
            'Determine the euclidean distance between the tip of the normal and the tip of the light vector.
            'Then change the colour based on the distance.

            'so first let's get the original color's fractional RGB values.
            Dim R As Double = iColor.FractionRed
            Dim G As Double = iColor.FractionGreen
            Dim B As Double = iColor.FractionBlue

            ' This is the distance between the tips of the two vectors. For unit vectors it runs
            ' from 0 for the same direction to 2 for opposite ones.
            Dim Separation As Double = (iNormal.x - iLight.x) ^ 2 + (iNormal.y - iLight.y) ^ 2 + (iNormal.z - iLight.z) ^ 2
            Separation = System.Math.Sqrt(Separation)
            ' Clipping to 0.5..1.5 caps the effect. With Strength 0.2 the factor below stays
            ' within -0.1..0.1, and a negative factor brightens the colour.
            Clip(Separation, 0.5, 1.5)
            Separation = Strength * (Separation - 1)

            'and then do what we need to do for both.
            iColor.SetFractionalRGB(R - (iLightColor.FractionRed * Separation), G - (iLightColor.FractionGreen * Separation), B - (iLightColor.FractionBlue * Separation))

        End Sub

        ''' <summary>
        ''' iColor is changed in place, so callers should pass a copy.
        ''' </summary>
        Public Sub FalloffShadeColor(ByVal iColor As OnColor, ByVal iNormal As On3dVector, ByVal iLight As On3dVector, ByVal iLightColor As OnColor, Optional ByVal Strength As Double = 0.2)
            'FalloffShadeColor algorithm:
            'Determine the euclidean distance between the tip of the normal and the tip of the light vector.
            'Then change the colour based on the distance.

            'so first let's get the original color's fractional RGB values.
            Dim R As Double = iColor.FractionRed
            Dim G As Double = iColor.FractionGreen
            Dim B As Double = iColor.FractionBlue

            Dim Separation As Double = (iNormal.x - iLight.x) ^ 2 + (iNormal.y - iLight.y) ^ 2 + (iNormal.z - iLight.z) ^ 2
            Separation = System.Math.Sqrt(Separation)
            Clip(Separation, 0.5, 1.5)
            ' As in the single-precision overload: with Strength 0.2 this factor stays within
            ' -0.1..0.1, and a negative factor brightens the colour.
            Separation = Strength * (Separation - 1)

            'and then do what we need to do for both.
            iColor.SetFractionalRGB(R - (iLightColor.FractionRed * Separation), G - (iLightColor.FractionGreen * Separation), B - (iLightColor.FractionBlue * Separation))

        End Sub


#End Region

    End Module
End Namespace
