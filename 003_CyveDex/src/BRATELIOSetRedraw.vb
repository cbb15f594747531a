' Turns painting of a WinForms control off and on by sending WM_SETREDRAW through SendMessage, so
' many changes can be batched without flicker. Each suspend needs a matching resume or the control
' stays unpainted. Resuming refreshes by default, because changes made while suspended were not
' painted.
Imports System.Runtime.InteropServices

Public Module BRATELIOSetRedraw
  Private Const WM_SETREDRAW As Int32 = 11

  <DllImport("user32.dll", EntryPoint:="SendMessage")>
  Private Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Int32, ByVal _
   wParam As Boolean, ByVal lParam As IntPtr) As Int32
  End Function

  Public Sub BRATELIOResumeDrawing(ByVal Target As Windows.Forms.Control, ByVal Redraw As Boolean)
    SendMessage(Target.Handle, WM_SETREDRAW, True, 0)
    If Redraw = True Then Target.Refresh()
  End Sub


  Public Sub BRATELIOSuspendDrawing(ByVal Target As Windows.Forms.Control)
    SendMessage(Target.Handle, WM_SETREDRAW, False, 0)
  End Sub

  ''' <summary>
  ''' Resumes painting and always forces a repaint through the two-argument overload.
  ''' </summary>
  Public Sub BRATELIOResumeDrawing(ByVal Target As Windows.Forms.Control)
    BRATELIOResumeDrawing(Target, True)
  End Sub

End Module
