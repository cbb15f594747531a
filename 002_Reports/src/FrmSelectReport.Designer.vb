<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated(),
 System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1726")>
Partial Class FrmSelectReport
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmSelectReport))
        Me.BtnUngefiltertenReportAnzeigen = New DevExpress.XtraEditors.SimpleButton()
        Me.BtnFilter = New DevExpress.XtraEditors.SimpleButton()
        Me.BtnCancel = New DevExpress.XtraEditors.SimpleButton()
        Me.TreeListReports = New DevExpress.XtraTreeList.TreeList()
        Me.ToolTipController1 = New DevExpress.Utils.ToolTipController(Me.components)
        CType(Me.TreeListReports, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'BtnUngefiltertenReportAnzeigen
        '
        Me.BtnUngefiltertenReportAnzeigen.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnUngefiltertenReportAnzeigen.Location = New System.Drawing.Point(791, 461)
        Me.BtnUngefiltertenReportAnzeigen.Name = "BtnUngefiltertenReportAnzeigen"
        Me.BtnUngefiltertenReportAnzeigen.Size = New System.Drawing.Size(162, 23)
        Me.BtnUngefiltertenReportAnzeigen.TabIndex = 1
        Me.BtnUngefiltertenReportAnzeigen.Text = "Report ohne Filter"
        '
        'BtnFilter
        '
        Me.BtnFilter.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnFilter.Location = New System.Drawing.Point(646, 462)
        Me.BtnFilter.Name = "BtnFilter"
        Me.BtnFilter.Size = New System.Drawing.Size(139, 22)
        Me.BtnFilter.TabIndex = 2
        Me.BtnFilter.Text = "Report mit Filter"
        '
        'BtnCancel
        '
        Me.BtnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnCancel.Location = New System.Drawing.Point(959, 461)
        Me.BtnCancel.Name = "BtnCancel"
        Me.BtnCancel.Size = New System.Drawing.Size(145, 23)
        Me.BtnCancel.TabIndex = 3
        Me.BtnCancel.Text = "Abbrechen"
        '
        'TreeListReports
        '
        Me.TreeListReports.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TreeListReports.Location = New System.Drawing.Point(12, 12)
        Me.TreeListReports.Name = "TreeListReports"
        Me.TreeListReports.Size = New System.Drawing.Size(1092, 444)
        Me.TreeListReports.TabIndex = 4
        Me.TreeListReports.ToolTipController = Me.ToolTipController1
        '
        'FrmSelectReport
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1116, 490)
        Me.Controls.Add(Me.TreeListReports)
        Me.Controls.Add(Me.BtnCancel)
        Me.Controls.Add(Me.BtnFilter)
        Me.Controls.Add(Me.BtnUngefiltertenReportAnzeigen)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "FrmSelectReport"
        Me.Text = "Reportauswahl"
        CType(Me.TreeListReports, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents BtnUngefiltertenReportAnzeigen As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BtnFilter As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BtnCancel As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents TreeListReports As DevExpress.XtraTreeList.TreeList
    Friend WithEvents ToolTipController1 As DevExpress.Utils.ToolTipController
End Class
