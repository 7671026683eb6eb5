Imports System.IO
Imports System.Reflection
Imports System.Web
Imports TelreLor.Foundation.Data
Imports TelreLor.WebAccess
Imports TelreLor.WebAccess.Settings
Imports Xunit

Public Class CacheTests

    ''' <summary>The cache that WebServer.CreateCache makes from the setting.</summary>
    Private Shared Function CreateCache(Of TValue)(Setting As BaseCacheSetting) As IRepository(Of Integer, TValue)
        ' CreateCache on WebServer is non-public, static and generic in both key and value, so it
        ' is found by reflection, closed over Integer keys and the requested value type, and
        ' invoked with the setting as its only argument. DirectCast lets a Nothing result pass
        ' through, which the checks for no cache rely on.
        Return DirectCast(GetType(WebServer).GetMethod("CreateCache", BindingFlags.NonPublic Or BindingFlags.Static).
                          MakeGenericMethod(GetType(Integer), GetType(TValue)).Invoke(Nothing, {Setting}), IRepository(Of Integer, TValue))
    End Function

    <Fact>
    Public Sub AMemoryCacheKeepsTheMostRecentlyUsedUpToItsCapacity()
        Site.Run(
            Sub()
                ' Capacity 2 with the "memory" storage means the third distinct key must push one
                ' entry out.
                Dim Cache = CreateCache(Of WorkTreeCacheItem)(New CustomWorkTreeCacheSetting With {.Capacity = 2, .StorageName = "memory"})
                Cache.Add(3001, New WorkTreeCacheItem("<tree id=""3001""/>", #2024-01-01#))
                Cache.Add(3002, New WorkTreeCacheItem("<tree id=""3002""/>", #2024-01-01#))
                ' Updating 3001 after 3002 was added makes 3001 the more recently used entry, so
                ' when 3003 arrives, 3002 is the least recently used and is the one evicted.
                Cache.Update(3001, New WorkTreeCacheItem("<tree id=""3001"" v=""2""/>", #2024-01-02#))
                Cache.Add(3003, New WorkTreeCacheItem("<tree id=""3003""/>", #2024-01-01#))
                ' An evicted key raises KeyNotFoundException rather than returning Nothing.
                Assert.Throws(Of KeyNotFoundException)(Function() Cache.GetData(3002))
                ' The update replaced the tree text and the modify date of 3001, and did not only
                ' move it in the order of use.
                Assert.Equal("<tree id=""3001"" v=""2""/>", Cache.GetData(3001).WorkTree)
                Assert.Equal(#2024-01-02#, Cache.GetData(3001).ModifyDate)
                Assert.Equal("<tree id=""3003""/>", Cache.GetData(3003).WorkTree)
                ' No cache without a capacity or a storage of the section.
                Assert.Null(CreateCache(Of WorkTreeCacheItem)(New CustomWorkTreeCacheSetting With {.Capacity = 0, .StorageName = "memory"}))
                Assert.Null(CreateCache(Of WorkTreeCacheItem)(New CustomWorkTreeCacheSetting With {.Capacity = 2, .StorageName = "disk"}))
            End Sub)
    End Sub

    <Fact>
    Public Sub ASqlCeCacheKeepsItsEntriesInItsFile()
        Site.Run(
            Sub()
                ' Signing in gives the session whose context supplies document 2001's versions.
                TestUser.SignIn("admin", "admin")
                ' Real version models give the file cache content to store and read back.
                Dim Versions = WebSession.Context.EDocuments.GetDocumentByID(2001).Versions.Select(Function(V) New Models.EDocumentVersionModel(V)).ToList()
                Assert.NotEmpty(Versions)
                Dim Setting As New DocumentVersionsCacheSettings With {.Capacity = 2, .StorageName = "file"}
                Dim Cache = CreateCache(Of DocumentVersionsCacheItem)(Setting)
                ' Creating the cache with the "file" storage is enough to create the database file
                ' under App_Data, before anything is added.
                Assert.True(File.Exists(HttpContext.Current.Server.MapPath("~/App_Data/Cache.db")))
                Cache.Add(2001, New DocumentVersionsCacheItem(Versions, #2024-02-03#, True))
                Cache.Add(2002, New DocumentVersionsCacheItem(New List(Of Models.EDocumentVersionModel), #2024-02-03#, False))
                ' Reading 2001 marks it as used, so 2002 is the least recently used entry when a
                ' third key arrives in this capacity-2 cache.
                Cache.GetData(2001)
                ' A cache made again from the section, as a later start would, finds the entries and their use.
                Dim Again = CreateCache(Of DocumentVersionsCacheItem)(Setting)
                ' Adding 2003 through the second instance evicts 2002, and the first instance then
                ' no longer finds it, so both instances work on one store.
                Again.Add(2003, New DocumentVersionsCacheItem(New List(Of Models.EDocumentVersionModel), #2024-02-04#, False))
                Assert.Throws(Of KeyNotFoundException)(Function() Cache.GetData(2002))
                Dim Item = Again.GetData(2001)
                Assert.True(Item.IsFullVersionList)
                Assert.Equal(#2024-02-03#, Item.ModifyDate)
                ' Versions are compared by number and author name, because the item read through
                ' the second instance need not be the same objects.
                Assert.Equal(Versions.Select(Function(V) V.Number), Item.Versions.Select(Function(V) V.Number))
                Assert.Equal(Versions.Select(Function(V) V.AuthorFullName), Item.Versions.Select(Function(V) V.AuthorFullName))
                ' The first instance sees the entry that the second one added, along with the
                ' false flag stored with it.
                Assert.False(Cache.GetData(2003).IsFullVersionList)
            End Sub, Cookies:=TestUser.SessionCookie("admin"))
    End Sub

End Class
