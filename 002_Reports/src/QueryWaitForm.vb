' Shows a progress dialog that mirrors an InfoClassWaitForm object, which other code updates while
' a query runs. A 100 ms timer tick or a call to Rebuild copies its headline, text and abort
' visibility onto the panel. Each one also cancels the current command when the cancel flag is
' set, and closes the form when the close flag is set.
Imports DevExpress.XtraEditors

Public Class QueryWaitForm
    Inherits XtraForm
    ''' <summary>
    ''' Shared, so every instance reads the object passed to the most recently constructed form.
    ''' </summary>
    Private Shared m_icwf As InfoClassWaitForm

    Public Sub New(ByVal icwf As InfoClassWaitForm)
        InitializeComponent()


        m_icwf = icwf
        Me.ProgressPanel1.Caption = m_icwf.g_Headline
        Me.ProgressPanel1.Description = m_icwf.g_txt
        Me.btnAbort.Visible = m_icwf.m_AbortVisible
        Me.Timer1.Interval = 100
        Me.Timer1.Enabled = True
        Me.Timer1.Start()
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' Activated and Deactivate keep toFront set, so the form re-activates itself only while it
        ' was the last active window.
        If m_icwf.toFront Then
            Me.BringToFront()
            Me.Activate()
        End If
        Me.ProgressPanel1.Caption = m_icwf.g_Headline
        Me.ProgressPanel1.Description = m_icwf.g_txt
        Me.ProgressPanel1.Refresh()
        Me.btnAbort.Visible = m_icwf.m_AbortVisible
        Me.Refresh()
        If m_icwf.m_CancelAction Then
            If Not IsNothing(m_icwf.g_currentCommand) Then
                m_icwf.g_currentCommand.Cancel()
                m_icwf.g_currentCommand.Dispose()
            End If
        End If
        If m_icwf.g_CloseForm Then
            Me.Close()
            ' The close flag is reset after closing, so a later form using the same object is not
            ' closed on its first tick.
            m_icwf.g_CloseForm = False
        End If

    End Sub

    Private Sub QueryWaitForm_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        m_icwf.toFront = True
    End Sub

    Public Sub Rebuild()
        If m_icwf.toFront Then
            Me.BringToFront()
            Me.Activate()
        End If
        Me.ProgressPanel1.Caption = m_icwf.g_Headline
        Me.ProgressPanel1.Description = m_icwf.g_txt
        Me.ProgressPanel1.Refresh()
        Me.btnAbort.Visible = m_icwf.m_AbortVisible
        Me.Refresh()
        If m_icwf.m_CancelAction Then
            If Not IsNothing(m_icwf.g_currentCommand) Then
                m_icwf.g_currentCommand.Cancel()
            End If
        End If
        If m_icwf.g_CloseForm Then
            Me.Close()
            m_icwf.g_CloseForm = False
        End If
    End Sub

    Private Sub QueryWaitForm_Deactivate(sender As Object, e As EventArgs) Handles Me.Deactivate
        m_icwf.toFront = False
    End Sub

    Private Sub btnAbort_Click(sender As Object, e As EventArgs) Handles btnAbort.Click
        If Not IsNothing(m_icwf.g_currentCommand) Then
            m_icwf.g_currentCommand.Cancel()
        End If
        m_icwf.m_CancelAction = True
        Me.Close()
        m_icwf.g_CloseForm = False
    End Sub
End Class
