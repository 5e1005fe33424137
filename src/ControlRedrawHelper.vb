' Turns painting of a WinForms control off and back on by sending the Win32 WM_SETREDRAW message
' to its handle, so many changes can be made without flicker. A control left suspended does not
' repaint until ResumeRedraw is called.
Imports System.Runtime.InteropServices

Public Module ControlRedrawHelper
	Private Const WM_SETREDRAW As Integer = 11

	<DllImport("user32.dll", EntryPoint:="SendMessage")>
	Private Function SendMessage(ByVal hWnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Boolean, ByVal lParam As IntPtr) As Integer
	End Function

	Public Sub ResumeRedraw(ByVal control As Control, ByVal refresh As Boolean)
		SendMessage(control.Handle, WM_SETREDRAW, True, IntPtr.Zero)
		' Re-enabling redraw alone does not repaint anything, so Refresh is needed to show changes
		' made while drawing was off.
		If refresh Then
			control.Refresh()
		End If
	End Sub

	Public Sub SuspendRedraw(ByVal control As Control)
		SendMessage(control.Handle, WM_SETREDRAW, False, IntPtr.Zero)
	End Sub

	Public Sub ResumeRedrawAndRefresh(ByVal control As Control)
		ResumeRedraw(control, True)
	End Sub
End Module
