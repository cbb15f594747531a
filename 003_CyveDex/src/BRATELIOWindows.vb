' Stores and restores form bounds through SaveSetting and GetSetting, under the program's short
' name and the section "WinExt". The keys are the form name plus "_Pos" or "_Size", and each holds
' two comma-separated numbers. Saving reads the normal bounds even when the form is minimized or
' maximized. Loading applies the size before the position and keeps the position inside the
' primary screen's working area. Missing or unreadable entries leave the form unchanged.
Imports System.Drawing
Imports System.Windows.Forms

Public Module BRATELIOWindows

    Public Sub SaveWindowPositionAndSize(ByVal f As Form)
        SaveWindowPosition(f)
        SaveWindowSize(f)
    End Sub
    Public Sub SaveWindowPosition(ByVal f As Form)
        ' A minimized or maximized form keeps its normal bounds in RestoreBounds.
        Dim b As Rectangle = IIf(f.WindowState = FormWindowState.Normal, f.Bounds, f.RestoreBounds)
        SaveSetting(BRATELIOGlobals.G_ProgramNameShort, "WinExt", f.Name & "_Pos", b.Left & "," & b.Top)
    End Sub

    Public Sub SaveWindowSize(ByVal f As Form)
        Dim b As Rectangle = IIf(f.WindowState = FormWindowState.Normal, f.Bounds, f.RestoreBounds)
        SaveSetting(BRATELIOGlobals.G_ProgramNameShort, "WinExt", f.Name & "_Size", b.Width & "," & b.Height)
    End Sub
    Public Sub LoadWindowPositionAndSize(ByVal f As Form)
        ' Size is applied first because the position clamping reads f.Width and f.Height.
        LoadWindowSize(f)
        LoadWindowPosition(f)

    End Sub
    Public Sub LoadWindowPosition(ByVal f As Form)
        Try
            Dim ws As String
            ws = GetSetting(BRATELIOGlobals.G_ProgramNameShort, "WinExt", f.Name & "_Pos", "")
            If ws = "" Then
                Exit Sub
            End If
            Dim words() As String
            words = Split(ws, ",")
            ' Exactly two comma-separated parts are required. A non-numeric part fails the Integer
            ' conversion and is swallowed by the Catch.
            If UBound(words) - LBound(words) + 1 <> 2 Then Exit Sub
            Dim pSize As Rectangle = Screen.PrimaryScreen.WorkingArea
            Dim l As Integer = words(LBound(words))
            Dim t As Integer = words(LBound(words) + 1)
            ' A left edge beyond the working area is pulled back so the form's right edge meets
            ' it. With a width of 1920, a saved 2500 and a form 800 wide, l becomes 1120.
            If l > pSize.Width Then
                l = pSize.Width - f.Width
            End If
            ' Negative results, including those for a form wider than the screen, end at 0.
            If l < 0 Then
                l = 0
            End If
            If t > pSize.Height Then
                t = pSize.Height - f.Height
            End If
            If t < 0 Then
                t = 0
            End If
            f.Location = New Point(l, t)
        Catch ex As Exception
        End Try
    End Sub

    Public Sub LoadWindowSize(ByVal f As Form)
        Try
            Dim ws As String
            ws = GetSetting(BRATELIOGlobals.G_ProgramNameShort, "WinExt", f.Name & "_Size", "")
            If ws = "" Then
                Exit Sub
            End If
            Dim words() As String
            words = Split(ws, ",")
            If UBound(words) - LBound(words) + 1 <> 2 Then Exit Sub
            Dim pSize As Rectangle = Screen.PrimaryScreen.WorkingArea
            Dim w As Integer = words(LBound(words))
            Dim h As Integer = words(LBound(words) + 1)

            f.Size = New Size(w, h)

        Catch ex As Exception
        End Try

    End Sub

End Module
