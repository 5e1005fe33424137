''' <summary>
''' Shows a message box through MessageBox.Show with every argument unchanged and returns the
''' DialogResult of the button pressed.
''' </summary>
Public NotInheritable Class MessageBoxHelper
	Public Shared Function Show(ByVal text As String, ByVal caption As String, ByVal buttons As MessageBoxButtons, ByVal icon As MessageBoxIcon, ByVal defaultButton As MessageBoxDefaultButton) As DialogResult
		Return MessageBox.Show(text, caption, buttons, icon, defaultButton)
	End Function
End Class
