''' <summary>
''' A cache entry: the image file it stands for, whether it has been processed, and bep, set while
''' the entry is active.
''' </summary>
Public NotInheritable Class BucketEntry2
	Public Property FileName As String
	Public Property Processed As Boolean
	<Newtonsoft.Json.JsonProperty("Active")>
	Public Property bep As Boolean
End Class
