Namespace ReportForms
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmReports
    Inherits DevExpress.XtraEditors.XtraForm

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.gcReportData = New DevExpress.XtraGrid.GridControl()
        Me.GridView1 = New DevExpress.XtraGrid.Views.Grid.GridView()
        Me.lblDatarecord = New System.Windows.Forms.Label()
        Me.btnSwapColumnHeader = New DevExpress.XtraEditors.SimpleButton()
        Me.btnLoadLayout = New DevExpress.XtraEditors.SimpleButton()
        Me.btnSaveLayout = New DevExpress.XtraEditors.SimpleButton()
        Me.btnResetLayout = New DevExpress.XtraEditors.SimpleButton()
        Me.btnSQL = New DevExpress.XtraEditors.SimpleButton()
        Me.btnExport = New DevExpress.XtraEditors.SimpleButton()
        CType(Me.gcReportData, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.GridView1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'gcReportData
        '
        Me.gcReportData.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gcReportData.Location = New System.Drawing.Point(0, 0)
        Me.gcReportData.MainView = Me.GridView1
        Me.gcReportData.Name = "gcReportData"
        Me.gcReportData.Size = New System.Drawing.Size(1145, 595)
        Me.gcReportData.TabIndex = 0
        Me.gcReportData.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {Me.GridView1})
        '
        'GridView1
        '
        Me.GridView1.GridControl = Me.gcReportData
        Me.GridView1.Name = "GridView1"
        Me.GridView1.OptionsBehavior.EditingMode = DevExpress.XtraGrid.Views.Grid.GridEditingMode.Inplace
        Me.GridView1.OptionsView.ColumnAutoWidth = False
        '
        'lblDatarecord
        '
        Me.lblDatarecord.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblDatarecord.Location = New System.Drawing.Point(12, 604)
        Me.lblDatarecord.Name = "lblDatarecord"
        Me.lblDatarecord.Size = New System.Drawing.Size(257, 14)
        Me.lblDatarecord.TabIndex = 1
        Me.lblDatarecord.Text = "Label1"
        '
        'btnSwapColumnHeader
        '
        Me.btnSwapColumnHeader.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnSwapColumnHeader.Location = New System.Drawing.Point(373, 599)
        Me.btnSwapColumnHeader.Name = "btnSwapColumnHeader"
        Me.btnSwapColumnHeader.Size = New System.Drawing.Size(229, 23)
        Me.btnSwapColumnHeader.TabIndex = 3
        Me.btnSwapColumnHeader.Text = "Wechsel Feldname / Spaltenüberschrift "
        Me.btnSwapColumnHeader.Visible = False
        '
        'btnLoadLayout
        '
        Me.btnLoadLayout.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnLoadLayout.Location = New System.Drawing.Point(741, 599)
        Me.btnLoadLayout.Name = "btnLoadLayout"
        Me.btnLoadLayout.Size = New System.Drawing.Size(127, 23)
        Me.btnLoadLayout.TabIndex = 8
        Me.btnLoadLayout.Tag = "NOSEC|TEXT:Form_idvDateienTabelle_39"
        Me.btnLoadLayout.Text = "Layout + Filter laden"
        '
        'btnSaveLayout
        '
        Me.btnSaveLayout.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnSaveLayout.Location = New System.Drawing.Point(608, 599)
        Me.btnSaveLayout.Name = "btnSaveLayout"
        Me.btnSaveLayout.Size = New System.Drawing.Size(127, 23)
        Me.btnSaveLayout.TabIndex = 7
        Me.btnSaveLayout.Tag = "NOSEC|TEXT:Form_idvDateienTabelle_38"
        Me.btnSaveLayout.Text = "Layout + Filter speichern"
        '
        'btnResetLayout
        '
        Me.btnResetLayout.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnResetLayout.Location = New System.Drawing.Point(874, 599)
        Me.btnResetLayout.Name = "btnResetLayout"
        Me.btnResetLayout.Size = New System.Drawing.Size(153, 23)
        Me.btnResetLayout.TabIndex = 9
        Me.btnResetLayout.Tag = ""
        Me.btnResetLayout.Text = "Layout + Filter zurücksetzen"
        '
        'btnSQL
        '
        Me.btnSQL.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnSQL.Location = New System.Drawing.Point(1033, 599)
        Me.btnSQL.Name = "btnSQL"
        Me.btnSQL.Size = New System.Drawing.Size(75, 23)
        Me.btnSQL.TabIndex = 10
        Me.btnSQL.Text = "SQL"
        Me.btnSQL.Visible = False
        '
        'btnExport
        '
        Me.btnExport.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnExport.Location = New System.Drawing.Point(287, 599)
        Me.btnExport.Name = "btnExport"
        Me.btnExport.Size = New System.Drawing.Size(81, 23)
        Me.btnExport.TabIndex = 11
        Me.btnExport.Text = "Export"
        '
        'FrmReports
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1145, 627)
        Me.Controls.Add(Me.btnExport)
        Me.Controls.Add(Me.btnSQL)
        Me.Controls.Add(Me.btnResetLayout)
        Me.Controls.Add(Me.btnLoadLayout)
        Me.Controls.Add(Me.btnSaveLayout)
        Me.Controls.Add(Me.btnSwapColumnHeader)
        Me.Controls.Add(Me.lblDatarecord)
        Me.Controls.Add(Me.gcReportData)
        Me.IconOptions.ShowIcon = False
        Me.Name = "FrmReports"
        Me.Text = "Report "
        CType(Me.gcReportData, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.GridView1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents gcReportData As DevExpress.XtraGrid.GridControl
    Private WithEvents GridView1 As DevExpress.XtraGrid.Views.Grid.GridView
    Friend WithEvents lblDatarecord As Label
    Friend WithEvents btnSwapColumnHeader As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents btnLoadLayout As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents btnSaveLayout As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents btnResetLayout As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents btnSQL As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents btnExport As DevExpress.XtraEditors.SimpleButton
End Class
End Namespace
