Namespace RhLib.Caching
''' <summary>
''' Nothing means "not cached". A delegate that returns Nothing is therefore called again on every
''' read of Cache.
''' </summary>
Public Class CacheObject(Of T)
 'Provides the basic framework to cache stuff for easy maintenance

 Protected m_Cache As T
 Protected m_CacheTime As Date
 Public Delegate Function ComputeCache() As T
 Protected m_Delegate As ComputeCache

 Public Sub New(ByVal funcCompute As ComputeCache)
  m_Cache = Nothing
  m_CacheTime = Nothing
  m_Delegate = funcCompute
 End Sub
 Public Sub New(ByVal funcCompute As ComputeCache, ByVal iInitialValue As T)
  Me.New(funcCompute)
  Me.m_Cache = iInitialValue
  If (Not iInitialValue Is Nothing) Then m_CacheTime = Date.Now
 End Sub

 Public Overridable Property Cache() As T
  Get
   ' For a value-type T, m_Cache is never Nothing, so this never computes.
   If Not IsCache Then UpdateCache()
   Return m_Cache
  End Get
  Set(ByVal value As T)
   ' Setting the value directly leaves CachedAt unchanged.
   m_Cache = value
  End Set
 End Property
 Public Overridable ReadOnly Property CachePointer() As T
  Get
   Return m_Cache
  End Get
 End Property
 Public Overridable ReadOnly Property CachedAt() As Date
  Get
   Return m_CacheTime
  End Get
 End Property
 Public Overridable Sub DestroyCache()
  ' CachedAt still reports the last fill time after this.
  m_Cache = Nothing
 End Sub

 Public Overridable ReadOnly Property IsCache() As Boolean
  Get
   Return Not (m_Cache Is Nothing)
  End Get
 End Property
 Public Overridable Function UpdateCache() As Boolean
  m_Cache = Me.m_Delegate.Invoke()
  If IsCache Then
   m_CacheTime = Date.Now
   Return True
  Else
   Return False
  End If
 End Function

 ''' <summary>
 ''' Allows to implicitly convert the Cache_Instance into an instance of type T
 ''' </summary>
 ''' <param name="Cache_Instance"></param>
 ''' <returns></returns>
 ''' <remarks></remarks>
 Public Shared Widening Operator CType(ByVal Cache_Instance As CacheObject(Of T)) As T
  'Provides an implicit operator between the cache object and the actual data
  Return Cache_Instance.Cache
 End Operator
End Class
End Namespace
