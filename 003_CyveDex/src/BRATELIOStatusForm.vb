''' <summary>
''' Keeps at most one progress window, in a module-level field, and lets any code show it, update it
''' and hide it. StatusFormShow builds the window only when none exists, so repeated calls reuse it;
''' StatusFormHide hides it and clears the field, so the next show builds a fresh window with the
''' bar back at zero. Each update routine first checks the field, so calls made while no window is
''' shown leave the UI alone. The bar runs from 0 to 1000: UpdateStatus scales a fraction by 1000,
''' while StatusFormSetCount takes the raw bar value.
''' </summary>
Public Module BRATELIOStatusForm

    Public m_Form_Progress As BRATELIOForm_Progress = Nothing

    Public Sub StatusFormHide()

        If m_Form_Progress IsNot Nothing Then
            m_Form_Progress.Hide()
            m_Form_Progress = Nothing
        End If

    End Sub

    Public Sub StatusFormShow()

        If m_Form_Progress Is Nothing Then
            m_Form_Progress = New BRATELIOForm_Progress
            m_Form_Progress.ProgressBar.Maximum = 1000
            m_Form_Progress.ProgressBar.Value = 0
            m_Form_Progress.Text = G_ProgramNameShort & " " & G_ProgramVersion
            m_Form_Progress.Show()
        End If

    End Sub

    Public Sub StatusFormSetCount(percentDone As Double)

        If m_Form_Progress IsNot Nothing Then
            ' The value is passed to the bar unscaled, so callers give it in the 0 to 1000 range
            ' set in StatusFormShow; for example, 500 fills the bar halfway.
            m_Form_Progress.ProgressBar.Value = CInt(percentDone)
        End If

    End Sub

    Public Sub UpdateSubStatus(s As String)
        If m_Form_Progress IsNot Nothing Then
            m_Form_Progress.Label4.Text = s
        End If
        ' DoEvents runs even when no window exists, so pending window messages are still processed
        ' and any label change repaints at once.
        Application.DoEvents()
    End Sub

    Public Sub UpdateSubStatusLeft(s As String)
        If m_Form_Progress IsNot Nothing Then
            m_Form_Progress.Label2.Text = s
        End If
        Application.DoEvents()
    End Sub

    Public Sub UpdateSubStatusRight(s As String)
        If m_Form_Progress IsNot Nothing Then
            m_Form_Progress.Label3.Text = s
        End If
        Application.DoEvents()
    End Sub

    Public Sub UpdateStatus(txt As String, percentDone As Double, Optional subtext As String = "", Optional subtextleft As String = "", Optional subtextright As String = "")
        If m_Form_Progress IsNot Nothing Then
            ' A value outside 0 to 1 leaves the bar where it was but still updates the texts; for
            ' example, 0.25 becomes 250 of 1000.
            If percentDone >= 0 And percentDone <= 1 Then
                m_Form_Progress.ProgressBar.Value = CInt(percentDone * 1000)
            End If

            m_Form_Progress.Label1.Text = txt

            ' An empty subtext keeps the label's previous text, so this routine cannot clear a
            ' sub-label; the three single-label routines above can.
            If subtext <> "" Then
                m_Form_Progress.Label4.Text = subtext
            End If

            If subtextleft <> "" Then
                m_Form_Progress.Label2.Text = subtextleft
            End If

            If subtextright <> "" Then
                m_Form_Progress.Label3.Text = subtextright
            End If

            Application.DoEvents()
        End If
    End Sub

    Public Sub StatusformToFront()
        If m_Form_Progress IsNot Nothing Then
            m_Form_Progress.BringToFront()
            Application.DoEvents()
        End If
    End Sub
End Module
