Imports RMA.OpenNURBS
Namespace RhLib.Caching
    ''' <summary>
    ''' Implementers should drop only cached data that can be built again, since callers may invoke
    ''' this whenever user constraints change.
    ''' </summary>
    Public Interface ICacheObjectImplementation

        ''' <summary>
        ''' Destroys any local virtual types that are cached according to local settings.  
        ''' Called when user constraints change.
        ''' </summary>
        ''' <remarks></remarks>
        Sub DestroyCaches()
    End Interface
End Namespace
