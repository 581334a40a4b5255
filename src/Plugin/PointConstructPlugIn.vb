' Registers the plug-in with Rhino and supplies its name, version and fixed contact attributes.
Imports PointConstruct.Components
Imports PointConstruct.Plugin

Namespace Plugin

Public Class PointConstructPlugIn
    Inherits RMA.Rhino.MRhinoUtilityPlugIn

  ' MRhinoUtilityPlugIn overrides
  Public Overrides Function PlugInID() As System.Guid
    ' Fixed plug-in identifier; changing it makes Rhino treat this as a different plug-in.
    Return New System.Guid("{78239bad-3976-4994-ae75-a81f6c947134}")
  End Function
  Public Overrides Function PlugInName() As String
    Return "PointSetTools"
  End Function
  Public Overrides Function PlugInVersion() As String
      Return "1.0.0.2"
  End Function
  Public Overrides Function OnLoadPlugIn() As Integer
    ' A return of 1 tells Rhino loading succeeded; no other setup is done here.
    Return 1
  End Function

End Class

''' <summary>
''' Fixed text shown in Rhino's plug-in information.
''' </summary>
Public Class PointConstructPlugInAttributes
  Inherits RMA.Rhino.MRhinoPlugInAttributes

  ' MRhinoPlugInAttributes overrides
  Public Overrides Function Organization() As String
    Return "Example Software Group"
  End Function

  Public Overrides Function Address() As String
    ' Lines are joined with CR LF so each part shows on its own line.
    Return "123 Programmer Lane" + ChrW(13) + ChrW(10) + _
        "City" + ChrW(13) + ChrW(10) + _
        "State" + ChrW(13) + ChrW(10) + _
        "12345-6789"
  End Function

  Public Overrides Function Country() As String
    Return "USA"
  End Function

  Public Overrides Function Phone() As String
    Return "123.456.7890"
  End Function

  Public Overrides Function Fax() As String
    Return "987.654.3210"
  End Function

  Public Overrides Function UpdateURL() As String
    Return "http://www.Rhino3D.com"
  End Function

  Public Overrides Function Email() As String
    Return "info@pointtools.example"
  End Function

  Public Overrides Function Website() As String
      Return "http://www.Rhino3D.com"
  End Function

End Class

End Namespace
