''' <summary>
''' An S3 bucket of the settings file: its name, a comment for the log and the two keys.
''' </summary>
Public NotInheritable Class BucketEntry
	Public Property Name As String
	Public Property Comment As String
	Public Property AccessKey As String
	Public Property SecretKey As String
End Class
