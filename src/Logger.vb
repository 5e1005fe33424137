''' <summary>
''' The program's log. Each line is time-stamped and goes to Security.log under StoragePath and to
''' the log window, under LogLock.
''' </summary>
Public NotInheritable Class Logger
	''' <summary>
	''' The imaging task that the rest of the program is running, for the log.
	''' </summary>
	Public Shared CurrentTask As String = String.Empty
	Public StoragePath As String
	''' <summary>
	''' Base names of the images that the rest of the program is still imaging.
	''' </summary>
	Public ReadOnly CompletedFallBackISOs As New List(Of String)
	Public ReadOnly CompletedNonFallBackISOs As New List(Of String)
	''' <summary>
	''' The cache entries waiting for the rest of the program to image them.
	''' </summary>
	Public ReadOnly ImagingTasks As New Queue(Of BucketEntry2)
	Public IsOpen As Boolean = True
	Public ReadOnly LogLock As New Object()
	Public ReadOnly LogWindow As New Form() With {.Text = "Log", .Size = New Size(640, 320)}
	Private ReadOnly _lines As New ListBox() With {.Dock = DockStyle.Fill, .HorizontalScrollbar = True}

	Public Sub New(ByVal storagePath As String)
		Me.StoragePath = storagePath
		LogWindow.Controls.Add(_lines)
	End Sub

	Public Sub Log(ByVal message As String)
		Dim line As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & "  " & message
		SyncLock LogLock
			Try
				System.IO.File.AppendAllText(System.IO.Path.Combine(StoragePath, "Security.log"), line & Environment.NewLine)
			Catch
			End Try
			' Lines from other threads reach the window through its own thread.
			If LogWindow.InvokeRequired Then
				LogWindow.BeginInvoke(New Action(Of String)(AddressOf ShowLine), line)
			Else
				ShowLine(line)
			End If
		End SyncLock
	End Sub

	Private Sub ShowLine(ByVal line As String)
		_lines.Items.Add(line)
	End Sub

	Public Sub AddImagingTask(ByVal entry As BucketEntry2)
		SyncLock ImagingTasks
			ImagingTasks.Enqueue(entry)
		End SyncLock
	End Sub

	''' <summary>
	''' Called when the program closes: the log window goes with it.
	''' </summary>
	Public Sub Close()
		LogWindow.Close()
	End Sub
End Class
