''' <summary>
''' A cache entry: the image file it stands for, whether it has been processed, and whether it is
''' active.
''' </summary>
Public NotInheritable Class BucketEntry2
	Public Property FileName As String
	Public Property Processed As Boolean
	Public Property Active As Boolean
End Class
