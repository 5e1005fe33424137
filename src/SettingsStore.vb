''' <summary>
''' The settings file, plain JSON beside the program: the storage folder, the buckets, the name of
''' the current bucket and the cache entries.
''' </summary>
Public NotInheritable Class SettingsStore
	Public Property StoragePath As String
	Public Property CurrentBucket As String
	Public Property Buckets As New List(Of BucketEntry)
	Public Property CacheEntries As New List(Of BucketEntry2)

	Public Shared Function Load(ByVal path As String) As SettingsStore
		Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of SettingsStore)(System.IO.File.ReadAllText(path))
	End Function
End Class
