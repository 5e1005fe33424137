<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "15.0.0.0"),  _
 Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
 Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
Friend Module ResourceStrings

	Private resourceMan As Global.System.Resources.ResourceManager

	Private resourceCulture As Global.System.Globalization.CultureInfo

	'<summary>
	'  Returns the cached ResourceManager instance used by this module.
	'</summary>
	Friend Function GetResourceManager() As Global.System.Resources.ResourceManager
		If Object.ReferenceEquals(resourceMan, Nothing) Then
			Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager(StringTable.GetString(1123816317), GetType(ResourceStrings).Assembly)
			resourceMan = temp
		End If
		Return resourceMan
	End Function

	'<summary>
	'  Returns the culture used for resource lookups.
	'</summary>
	Friend Function GetCulture() As Global.System.Globalization.CultureInfo
		Return resourceCulture
	End Function

	'<summary>
	'  Overrides the current thread's CurrentUICulture for all
	'  resource lookups using this module.
	'</summary>
	Friend Sub SetCulture(ByVal value As Global.System.Globalization.CultureInfo)
		resourceCulture = value
	End Sub

	Friend ReadOnly Property ByteResource01() As Byte()
		Get
			Dim obj As Object = GetResourceManager().GetObject(StringTable.GetString(1123816304), resourceCulture)
			Return CType(obj, Byte())
		End Get
	End Property

	Friend ReadOnly Property ByteResource02() As Byte()
		Get
			Dim obj As Object = GetResourceManager().GetObject(StringTable.GetString(1123816267), resourceCulture)
			Return CType(obj, Byte())
		End Get
	End Property

	Friend ReadOnly Property ByteResource03() As Byte()
		Get
			Dim obj As Object = GetResourceManager().GetObject(StringTable.GetString(1123816281), resourceCulture)
			Return CType(obj, Byte())
		End Get
	End Property

	Friend ReadOnly Property ByteResource04() As Byte()
		Get
			Dim obj As Object = GetResourceManager().GetObject(StringTable.GetString(1123816233), resourceCulture)
			Return CType(obj, Byte())
		End Get
	End Property

	Friend ReadOnly Property BitmapResource01() As System.Drawing.Bitmap
		Get
			Dim obj As Object = GetResourceManager().GetObject(StringTable.GetString(1123816249), resourceCulture)
			Return CType(obj, System.Drawing.Bitmap)
		End Get
	End Property

	Friend ReadOnly Property ByteResource05() As Byte()
		Get
			Dim obj As Object = GetResourceManager().GetObject(StringTable.GetString(1123816222), resourceCulture)
			Return CType(obj, Byte())
		End Get
	End Property

	Friend ReadOnly Property StringResource01() As String
		Get
			Return GetResourceManager().GetString(StringTable.GetString(1123815650), resourceCulture)
		End Get
	End Property

	Friend ReadOnly Property ByteResource06() As Byte()
		Get
			Dim obj As Object = GetResourceManager().GetObject(StringTable.GetString(1123815675), resourceCulture)
			Return CType(obj, Byte())
		End Get
	End Property

	Friend ReadOnly Property ByteResource07() As Byte()
		Get
			Dim obj As Object = GetResourceManager().GetObject(StringTable.GetString(1123815626), resourceCulture)
			Return CType(obj, Byte())
		End Get
	End Property

	Friend ReadOnly Property ByteResource08() As Byte()
		Get
			Dim obj As Object = GetResourceManager().GetObject(StringTable.GetString(1123815593), resourceCulture)
			Return CType(obj, Byte())
		End Get
	End Property

	Friend ReadOnly Property ByteResource09() As Byte()
		Get
			Dim obj As Object = GetResourceManager().GetObject(StringTable.GetString(1123815556), resourceCulture)
			Return CType(obj, Byte())
		End Get
	End Property

	Friend ReadOnly Property ByteResource10() As Byte()
		Get
			Dim obj As Object = GetResourceManager().GetObject(StringTable.GetString(1123815522), resourceCulture)
			Return CType(obj, Byte())
		End Get
	End Property

	Friend ReadOnly Property BitmapResource02() As System.Drawing.Bitmap
		Get
			Dim obj As Object = GetResourceManager().GetObject(StringTable.GetString(1123815509), resourceCulture)
			Return CType(obj, System.Drawing.Bitmap)
		End Get
	End Property

	Friend ReadOnly Property BitmapResource03() As System.Drawing.Bitmap
		Get
			Dim obj As Object = GetResourceManager().GetObject(StringTable.GetString(1123815461), resourceCulture)
			Return CType(obj, System.Drawing.Bitmap)
		End Get
	End Property

	Friend ReadOnly Property StringResource02() As String
		Get
			Return GetResourceManager().GetString(StringTable.GetString(1123815476), resourceCulture)
		End Get
	End Property

	Friend ReadOnly Property StringResource03() As String
		Get
			Return GetResourceManager().GetString(StringTable.GetString(1123815428), resourceCulture)
		End Get
	End Property

	Friend ReadOnly Property ByteResource11() As Byte()
		Get
			Dim obj As Object = GetResourceManager().GetObject(StringTable.GetString(1123815444), resourceCulture)
			Return CType(obj, Byte())
		End Get
	End Property

	Friend ReadOnly Property ByteResource12() As Byte()
		Get
			Dim obj As Object = GetResourceManager().GetObject(StringTable.GetString(1123815904), resourceCulture)
			Return CType(obj, Byte())
		End Get
	End Property

	Friend ReadOnly Property ByteResource13() As Byte()
		Get
			Dim obj As Object = GetResourceManager().GetObject(StringTable.GetString(1123815884), resourceCulture)
			Return CType(obj, Byte())
		End Get
	End Property

	Friend ReadOnly Property ByteResource14() As Byte()
		Get
			Dim obj As Object = GetResourceManager().GetObject(StringTable.GetString(1123815846), resourceCulture)
			Return CType(obj, Byte())
		End Get
	End Property

	Friend ReadOnly Property StringResource04() As String
		Get
			Return GetResourceManager().GetString(StringTable.GetString(1123815858), resourceCulture)
		End Get
	End Property

	Friend ReadOnly Property StringResource05() As String
		Get
			Return GetResourceManager().GetString(StringTable.GetString(1123815836), resourceCulture)
		End Get
	End Property

	Friend ReadOnly Property ByteResource15() As Byte()
		Get
			Dim obj As Object = GetResourceManager().GetObject(StringTable.GetString(1123815790), resourceCulture)
			Return CType(obj, Byte())
		End Get
	End Property

	Friend ReadOnly Property ByteResource16() As Byte()
		Get
			Dim obj As Object = GetResourceManager().GetObject(StringTable.GetString(1123815783), resourceCulture)
			Return CType(obj, Byte())
		End Get
	End Property

	Friend ReadOnly Property BitmapResource04() As System.Drawing.Bitmap
		Get
			Dim obj As Object = GetResourceManager().GetObject(StringTable.GetString(1123815797), resourceCulture)
			Return CType(obj, System.Drawing.Bitmap)
		End Get
	End Property

	Friend ReadOnly Property ByteResource17() As Byte()
		Get
			Dim obj As Object = GetResourceManager().GetObject(StringTable.GetString(1123815761), resourceCulture)
			Return CType(obj, Byte())
		End Get
	End Property

	Friend ReadOnly Property ByteResource18() As Byte()
		Get
			Dim obj As Object = GetResourceManager().GetObject(StringTable.GetString(1123815743), resourceCulture)
			Return CType(obj, Byte())
		End Get
	End Property

	Friend ReadOnly Property ByteResource19() As Byte()
		Get
			Dim obj As Object = GetResourceManager().GetObject(StringTable.GetString(1123815729), resourceCulture)
			Return CType(obj, Byte())
		End Get
	End Property

	Friend ReadOnly Property ByteResource20() As Byte()
		Get
			Dim obj As Object = GetResourceManager().GetObject(StringTable.GetString(1123815704), resourceCulture)
			Return CType(obj, Byte())
		End Get
	End Property

	Friend ReadOnly Property ByteResource21() As Byte()
		Get
			Dim obj As Object = GetResourceManager().GetObject(StringTable.GetString(1123817191), resourceCulture)
			Return CType(obj, Byte())
		End Get
	End Property

	Friend ReadOnly Property ByteResource22() As Byte()
		Get
			Dim obj As Object = GetResourceManager().GetObject(StringTable.GetString(1123817205), resourceCulture)
			Return CType(obj, Byte())
		End Get
	End Property

	Friend ReadOnly Property ByteResource23() As Byte()
		Get
			Dim obj As Object = GetResourceManager().GetObject(StringTable.GetString(1123817158), resourceCulture)
			Return CType(obj, Byte())
		End Get
	End Property

	Friend ReadOnly Property ByteResource24() As Byte()
		Get
			Dim obj As Object = GetResourceManager().GetObject(StringTable.GetString(1123817175), resourceCulture)
			Return CType(obj, Byte())
		End Get
	End Property

	Friend ReadOnly Property ByteResource25() As Byte()
		Get
			Dim obj As Object = GetResourceManager().GetObject(StringTable.GetString(1123817148), resourceCulture)
			Return CType(obj, Byte())
		End Get
	End Property

	Friend ReadOnly Property ByteResource26() As Byte()
		Get
			Dim obj As Object = GetResourceManager().GetObject(StringTable.GetString(1123817094), resourceCulture)
			Return CType(obj, Byte())
		End Get
	End Property

	Friend ReadOnly Property ByteResource27() As Byte()
		Get
			Dim obj As Object = GetResourceManager().GetObject(StringTable.GetString(1123817110), resourceCulture)
			Return CType(obj, Byte())
		End Get
	End Property

	Friend ReadOnly Property BitmapResource05() As System.Drawing.Bitmap
		Get
			Dim obj As Object = GetResourceManager().GetObject(StringTable.GetString(1123817085), resourceCulture)
			Return CType(obj, System.Drawing.Bitmap)
		End Get
	End Property

	Friend ReadOnly Property BitmapResource06() As System.Drawing.Bitmap
		Get
			Dim obj As Object = GetResourceManager().GetObject(StringTable.GetString(1123817034), resourceCulture)
			Return CType(obj, System.Drawing.Bitmap)
		End Get
	End Property

	Friend ReadOnly Property BitmapResource07() As System.Drawing.Bitmap
		Get
			Dim obj As Object = GetResourceManager().GetObject(StringTable.GetString(1123817040), resourceCulture)
			Return CType(obj, System.Drawing.Bitmap)
		End Get
	End Property

	Friend ReadOnly Property ByteResource28() As Byte()
		Get
			Dim obj As Object = GetResourceManager().GetObject(StringTable.GetString(1123817023), resourceCulture)
			Return CType(obj, Byte())
		End Get
	End Property

	Friend ReadOnly Property BitmapResource08() As System.Drawing.Bitmap
		Get
			Dim obj As Object = GetResourceManager().GetObject(StringTable.GetString(1123816986), resourceCulture)
			Return CType(obj, System.Drawing.Bitmap)
		End Get
	End Property

	Friend ReadOnly Property ByteResource29() As Byte()
		Get
			Dim obj As Object = GetResourceManager().GetObject(StringTable.GetString(1123817459), resourceCulture)
			Return CType(obj, Byte())
		End Get
	End Property
End Module
