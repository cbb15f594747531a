<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmSQL
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmSQL))
        Me.BtnCancel = New DevExpress.XtraEditors.SimpleButton()
        Me.ToolTipController1 = New DevExpress.Utils.ToolTipController(Me.components)
        Me.tbSQL = New System.Windows.Forms.TextBox()
        Me.btnExecuteSQL = New DevExpress.XtraEditors.SimpleButton()
        Me.lbMeta = New System.Windows.Forms.Label()
        Me.lbTabellen = New System.Windows.Forms.Label()
        Me.lbFelder = New System.Windows.Forms.Label()
        Me.lstBTabellen = New System.Windows.Forms.ListBox()
        Me.lblDescription = New System.Windows.Forms.Label()
        Me.lvFelder = New System.Windows.Forms.ListView()
        Me.Feldname = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.Anzeigetext = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.Typ = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.Beschreibung = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.btnSave = New DevExpress.XtraEditors.SimpleButton()
        Me.btnLoad = New DevExpress.XtraEditors.SimpleButton()
        Me.btnVisualEditor = New DevExpress.XtraEditors.SimpleButton()
        Me.btnSaveVQuery = New DevExpress.XtraEditors.SimpleButton()
        Me.btnLoadVQuery = New DevExpress.XtraEditors.SimpleButton()
        Me.SqlDataSource1 = New DevExpress.DataAccess.Sql.SqlDataSource(Me.components)
        Me.richEditControl1 = New DevExpress.XtraRichEdit.RichEditControl()
        Me.SuspendLayout()
        '
        'BtnCancel
        '
        Me.BtnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnCancel.Location = New System.Drawing.Point(1252, 810)
        Me.BtnCancel.Name = "BtnCancel"
        Me.BtnCancel.Size = New System.Drawing.Size(145, 23)
        Me.BtnCancel.TabIndex = 3
        Me.BtnCancel.Text = "Schließen"
        '
        'tbSQL
        '
        Me.tbSQL.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbSQL.Font = New System.Drawing.Font("Courier New", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tbSQL.Location = New System.Drawing.Point(429, 32)
        Me.tbSQL.Multiline = True
        Me.tbSQL.Name = "tbSQL"
        Me.tbSQL.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.tbSQL.Size = New System.Drawing.Size(968, 484)
        Me.tbSQL.TabIndex = 4
        '
        'btnExecuteSQL
        '
        Me.btnExecuteSQL.Location = New System.Drawing.Point(429, 523)
        Me.btnExecuteSQL.Name = "btnExecuteSQL"
        Me.btnExecuteSQL.Size = New System.Drawing.Size(145, 23)
        Me.btnExecuteSQL.TabIndex = 6
        Me.btnExecuteSQL.Text = "SQL ausführen"
        '
        'lbMeta
        '
        Me.lbMeta.AutoSize = True
        Me.lbMeta.Location = New System.Drawing.Point(430, 10)
        Me.lbMeta.Name = "lbMeta"
        Me.lbMeta.Size = New System.Drawing.Size(28, 13)
        Me.lbMeta.TabIndex = 8
        Me.lbMeta.Text = "SQL"
        '
        'lbTabellen
        '
        Me.lbTabellen.AutoSize = True
        Me.lbTabellen.Location = New System.Drawing.Point(12, 9)
        Me.lbTabellen.Name = "lbTabellen"
        Me.lbTabellen.Size = New System.Drawing.Size(48, 13)
        Me.lbTabellen.TabIndex = 10
        Me.lbTabellen.Text = "Tabellen"
        '
        'lbFelder
        '
        Me.lbFelder.AutoSize = True
        Me.lbFelder.Location = New System.Drawing.Point(9, 539)
        Me.lbFelder.Name = "lbFelder"
        Me.lbFelder.Size = New System.Drawing.Size(125, 13)
        Me.lbFelder.TabIndex = 11
        Me.lbFelder.Text = "Felder und Beschreibung"
        '
        'lstBTabellen
        '
        Me.lstBTabellen.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lstBTabellen.FormattingEnabled = True
        Me.lstBTabellen.ItemHeight = 16
        Me.lstBTabellen.Location = New System.Drawing.Point(12, 32)
        Me.lstBTabellen.Name = "lstBTabellen"
        Me.lstBTabellen.Size = New System.Drawing.Size(411, 372)
        Me.lstBTabellen.TabIndex = 12
        '
        'lblDescription
        '
        Me.lblDescription.Location = New System.Drawing.Point(15, 416)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Size = New System.Drawing.Size(408, 100)
        Me.lblDescription.TabIndex = 14
        Me.lblDescription.Text = " "
        '
        'lvFelder
        '
        Me.lvFelder.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvFelder.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.Feldname, Me.Anzeigetext, Me.Typ, Me.Beschreibung})
        Me.lvFelder.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lvFelder.FullRowSelect = True
        Me.lvFelder.HideSelection = False
        Me.lvFelder.Location = New System.Drawing.Point(12, 563)
        Me.lvFelder.Name = "lvFelder"
        Me.lvFelder.Size = New System.Drawing.Size(1385, 241)
        Me.lvFelder.TabIndex = 15
        Me.lvFelder.UseCompatibleStateImageBehavior = False
        Me.lvFelder.View = System.Windows.Forms.View.Details
        '
        'Feldname
        '
        Me.Feldname.Text = "Feldname"
        Me.Feldname.Width = 200
        '
        'Anzeigetext
        '
        Me.Anzeigetext.Text = "Anzeigetext"
        Me.Anzeigetext.Width = 200
        '
        'Typ
        '
        Me.Typ.Text = "Typ"
        Me.Typ.Width = 120
        '
        'Beschreibung
        '
        Me.Beschreibung.Text = "Beschreibung"
        Me.Beschreibung.Width = 2000
        '
        'btnSave
        '
        Me.btnSave.Location = New System.Drawing.Point(580, 523)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(145, 23)
        Me.btnSave.TabIndex = 16
        Me.btnSave.Text = "Speichern"
        '
        'btnLoad
        '
        Me.btnLoad.Location = New System.Drawing.Point(731, 523)
        Me.btnLoad.Name = "btnLoad"
        Me.btnLoad.Size = New System.Drawing.Size(145, 23)
        Me.btnLoad.TabIndex = 17
        Me.btnLoad.Text = "Laden"
        '
        'btnVisualEditor
        '
        Me.btnVisualEditor.Location = New System.Drawing.Point(882, 523)
        Me.btnVisualEditor.Name = "btnVisualEditor"
        Me.btnVisualEditor.Size = New System.Drawing.Size(145, 23)
        Me.btnVisualEditor.TabIndex = 18
        Me.btnVisualEditor.Text = "Visueller SQL-Editor"
        '
        'btnSaveVQuery
        '
        Me.btnSaveVQuery.Enabled = False
        Me.btnSaveVQuery.Location = New System.Drawing.Point(1033, 523)
        Me.btnSaveVQuery.Name = "btnSaveVQuery"
        Me.btnSaveVQuery.Size = New System.Drawing.Size(145, 23)
        Me.btnSaveVQuery.TabIndex = 19
        Me.btnSaveVQuery.Text = "Visuelle Query speichern"
        '
        'btnLoadVQuery
        '
        Me.btnLoadVQuery.Location = New System.Drawing.Point(1184, 523)
        Me.btnLoadVQuery.Name = "btnLoadVQuery"
        Me.btnLoadVQuery.Size = New System.Drawing.Size(145, 23)
        Me.btnLoadVQuery.TabIndex = 20
        Me.btnLoadVQuery.Text = "Visuelle Query laden"
        '
        'SqlDataSource1
        '
        Me.SqlDataSource1.Name = "SqlDataSource1"
        '
        'richEditControl1
        '
        Me.richEditControl1.ActiveViewType = DevExpress.XtraRichEdit.RichEditViewType.Draft
        Me.richEditControl1.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.richEditControl1.LayoutUnit = DevExpress.XtraRichEdit.DocumentLayoutUnit.Pixel
        Me.richEditControl1.Location = New System.Drawing.Point(1288, 497)
        Me.richEditControl1.Margin = New System.Windows.Forms.Padding(2)
        Me.richEditControl1.Name = "richEditControl1"
        Me.richEditControl1.Options.HorizontalRuler.Visibility = DevExpress.XtraRichEdit.RichEditRulerVisibility.Hidden
        Me.richEditControl1.Size = New System.Drawing.Size(105, 49)
        Me.richEditControl1.TabIndex = 21
        Me.richEditControl1.Visible = False
        '
        'FrmSQL
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1404, 845)
        Me.Controls.Add(Me.richEditControl1)
        Me.Controls.Add(Me.btnLoadVQuery)
        Me.Controls.Add(Me.btnSaveVQuery)
        Me.Controls.Add(Me.btnVisualEditor)
        Me.Controls.Add(Me.btnLoad)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.lvFelder)
        Me.Controls.Add(Me.lblDescription)
        Me.Controls.Add(Me.lstBTabellen)
        Me.Controls.Add(Me.lbFelder)
        Me.Controls.Add(Me.lbTabellen)
        Me.Controls.Add(Me.lbMeta)
        Me.Controls.Add(Me.btnExecuteSQL)
        Me.Controls.Add(Me.tbSQL)
        Me.Controls.Add(Me.BtnCancel)
        Me.Icon = CType(resources.GetObject("$this.Icon"),Global.System.Drawing.Icon)
        Me.Name = "FrmSQL"
        Me.Text = "SQL"
        Me.ResumeLayout(false)
        Me.PerformLayout

End Sub
    Friend WithEvents BtnCancel As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents ToolTipController1 As DevExpress.Utils.ToolTipController
    Friend WithEvents tbSQL As TextBox
    Friend WithEvents btnExecuteSQL As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents lbMeta As Label
    Friend WithEvents lbTabellen As Label
    Friend WithEvents lbFelder As Label
    Friend WithEvents lstBTabellen As ListBox
    Friend WithEvents lblDescription As Label
    Friend WithEvents lvFelder As ListView
    Friend WithEvents Feldname As ColumnHeader
    Friend WithEvents Anzeigetext As ColumnHeader
    Friend WithEvents Typ As ColumnHeader
    Friend WithEvents Beschreibung As ColumnHeader
    Friend WithEvents btnSave As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents btnLoad As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents btnVisualEditor As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents btnSaveVQuery As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents btnLoadVQuery As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents SqlDataSource1 As DevExpress.DataAccess.Sql.SqlDataSource
    Private WithEvents richEditControl1 As DevExpress.XtraRichEdit.RichEditControl
End Class
