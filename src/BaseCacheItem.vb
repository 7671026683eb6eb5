''' <summary>
'''  Base abstract class for cached object. Contans ModifyDate field.
''' </summary>
Public MustInherit Class BaseCacheItem
    ''' <summary>
    ''' Each derived constructor sets this from the modify date of the cached system objects.
    ''' </summary>
    Public ModifyDate As DateTime

End Class
