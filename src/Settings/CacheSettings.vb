' Configuration section that gathers the cache settings: three optional child elements, each a
' BaseCacheSetting subclass with its own fixed Name, plus the collection of storage elements. Each
' getter casts the element the framework stored under that attribute name to its declared type.
' Storages has no setter, so its entries come only from the configuration file or from changes
' made to the returned collection.
Imports System.Configuration

Namespace Settings

	Public Class CacheSettings
		Inherits ConfigurationSection

		<ConfigurationProperty("customWorkTree", IsRequired:=False)>
		Public Property CustomWorkTree As CustomWorkTreeCacheSetting
			Get
				Return DirectCast(Me("customWorkTree"), CustomWorkTreeCacheSetting)
			End Get
			Set(value As CustomWorkTreeCacheSetting)
				Me("customWorkTree") = value
			End Set
		End Property

		<ConfigurationProperty("documentVersions", IsRequired:=False)>
		Public Property DocumentVersionsCache As DocumentVersionsCacheSettings
			Get
				Return DirectCast(Me("documentVersions"), DocumentVersionsCacheSettings)
			End Get
			Set(value As DocumentVersionsCacheSettings)
				Me("documentVersions") = value
			End Set
		End Property

		<ConfigurationProperty("userScope", IsRequired:=False)>
		Public Property UserScope As UserScopeCacheSettings
			Get
				Return DirectCast(Me("userScope"), UserScopeCacheSettings)
			End Get
			Set(value As UserScopeCacheSettings)
				Me("userScope") = value
			End Set
		End Property

		''' <summary>
		''' Entries are StorageSetting elements keyed by their Name, as StorageSettingCollection
		''' defines.
		''' </summary>
		<ConfigurationProperty("storages", IsDefaultCollection:=True)>
		Public ReadOnly Property Storages As StorageSettingCollection
			Get
				Return DirectCast(Me("storages"), StorageSettingCollection)
			End Get
		End Property

	End Class

End Namespace
