''' <summary>
''' An S3 bucket of the settings file: its name, a comment for the log and the two keys.
''' </summary>
Public NotInheritable Class BucketEntry
	<Newtonsoft.Json.JsonProperty("Name")>
	Public Property getBucket_name As String
	<Newtonsoft.Json.JsonProperty("Comment")>
	Public Property Bucket_comments As String
	<Newtonsoft.Json.JsonProperty("AccessKey")>
	Public Property getS3senderKey As String
	<Newtonsoft.Json.JsonProperty("SecretKey")>
	Public Property getS3secretKey As String
End Class
