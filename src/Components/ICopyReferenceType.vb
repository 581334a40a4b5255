' Declares one function, CastCopy, which returns a value of the type parameter T.
Namespace Components
    Public Interface ICopyReferenceType(Of T)
        Function CastCopy() As T
    End Interface
End Namespace
