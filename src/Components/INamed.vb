' Gives implementers a read-only Name and Description, both strings.
Namespace Components
    Public Interface INamed
        ReadOnly Property Name() As String
        ReadOnly Property Description() As String
    End Interface
End Namespace
