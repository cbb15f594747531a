Namespace Forms
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class RibbonMainForm1
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(RibbonMainForm1))
        Me.RibbonControl = New DevExpress.XtraBars.Ribbon.RibbonControl()
        Me.BtnOpenKURS_Datapool = New DevExpress.XtraBars.BarButtonItem()
        Me.BtnReports = New DevExpress.XtraBars.BarButtonItem()
        Me.staticCopyright = New DevExpress.XtraBars.BarStaticItem()
        Me.KURS_Datenpool = New DevExpress.XtraBars.BarStaticItem()
        Me.BarStaticItem1 = New DevExpress.XtraBars.BarStaticItem()
        Me.btnTest = New DevExpress.XtraBars.BarButtonItem()
        Me.BarStaticItem3 = New DevExpress.XtraBars.BarStaticItem()
        Me.RACF_Pool = New DevExpress.XtraBars.BarStaticItem()
        Me.bbiRACF = New DevExpress.XtraBars.BarButtonItem()
        Me.RibbonPage1 = New DevExpress.XtraBars.Ribbon.RibbonPage()
        Me.RibbonPageGroup1 = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.RibbonPageGroup2 = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.RibbonPageGroup3 = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.RibbonStatusBar = New DevExpress.XtraBars.Ribbon.RibbonStatusBar()
        Me.XtraOpenFileDialog1 = New DevExpress.XtraEditors.XtraOpenFileDialog(Me.components)
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.WebBrowser1 = New System.Windows.Forms.WebBrowser()
        Me.BarStaticItem2 = New DevExpress.XtraBars.BarStaticItem()
        CType(Me.RibbonControl, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'RibbonControl
        '
        Me.RibbonControl.EmptyAreaImageOptions.ImagePadding = New System.Windows.Forms.Padding(26, 24, 26, 24)
        Me.RibbonControl.ExpandCollapseItem.Id = 0
        Me.RibbonControl.Items.AddRange(New DevExpress.XtraBars.BarItem() {Me.RibbonControl.ExpandCollapseItem, Me.RibbonControl.SearchEditItem, Me.BtnOpenKURS_Datapool, Me.BtnReports, Me.staticCopyright, Me.KURS_Datenpool, Me.BarStaticItem1, Me.btnTest, Me.BarStaticItem3, Me.RACF_Pool, Me.bbiRACF})
        Me.RibbonControl.Location = New System.Drawing.Point(0, 0)
        Me.RibbonControl.MaxItemId = 16
        Me.RibbonControl.Name = "RibbonControl"
        Me.RibbonControl.Pages.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPage() {Me.RibbonPage1})
        Me.RibbonControl.Size = New System.Drawing.Size(1494, 143)
        Me.RibbonControl.StatusBar = Me.RibbonStatusBar
        '
        'BtnOpenKURS_Datapool
        '
        Me.BtnOpenKURS_Datapool.Caption = "KURS Datenpool öffnen"
        Me.BtnOpenKURS_Datapool.Id = 1
        Me.BtnOpenKURS_Datapool.Name = "BtnOpenKURS_Datapool"
        '
        'BtnReports
        '
        Me.BtnReports.Caption = "Reports"
        Me.BtnReports.Id = 3
        Me.BtnReports.Name = "BtnReports"
        '
        'staticCopyright
        '
        Me.staticCopyright.Caption = "BarStaticItem1"
        Me.staticCopyright.Id = 6
        Me.staticCopyright.Name = "staticCopyright"
        '
        'KURS_Datenpool
        '
        Me.KURS_Datenpool.Caption = "KURS_Datenpool"
        Me.KURS_Datenpool.Id = 8
        Me.KURS_Datenpool.Name = "KURS_Datenpool"
        '
        'BarStaticItem1
        '
        Me.BarStaticItem1.Caption = "Kurs-Datenpool"
        Me.BarStaticItem1.Id = 9
        Me.BarStaticItem1.Name = "BarStaticItem1"
        '
        'btnTest
        '
        Me.btnTest.Caption = "Test Button"
        Me.btnTest.Id = 11
        Me.btnTest.Name = "btnTest"
        '
        'BarStaticItem3
        '
        Me.BarStaticItem3.Caption = "RACF Pool"
        Me.BarStaticItem3.Id = 13
        Me.BarStaticItem3.Name = "BarStaticItem3"
        '
        'RACF_Pool
        '
        Me.RACF_Pool.Caption = "RACF"
        Me.RACF_Pool.Id = 14
        Me.RACF_Pool.Name = "RACF_Pool"
        '
        'bbiRACF
        '
        Me.bbiRACF.Caption = "RACF Pool öffnen"
        Me.bbiRACF.Id = 15
        Me.bbiRACF.Name = "bbiRACF"
        '
        'RibbonPage1
        '
        Me.RibbonPage1.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.RibbonPageGroup1, Me.RibbonPageGroup2, Me.RibbonPageGroup3})
        Me.RibbonPage1.Name = "RibbonPage1"
        Me.RibbonPage1.Text = "Hauptmenü"
        '
        'RibbonPageGroup1
        '
        Me.RibbonPageGroup1.ItemLinks.Add(Me.BtnOpenKURS_Datapool)
        Me.RibbonPageGroup1.ItemLinks.Add(Me.BtnReports)
        Me.RibbonPageGroup1.Name = "RibbonPageGroup1"
        Me.RibbonPageGroup1.Text = "Berechtigungsadministration"
        '
        'RibbonPageGroup2
        '
        Me.RibbonPageGroup2.ItemLinks.Add(Me.BarStaticItem1)
        Me.RibbonPageGroup2.ItemLinks.Add(Me.KURS_Datenpool)
        Me.RibbonPageGroup2.Name = "RibbonPageGroup2"
        Me.RibbonPageGroup2.Text = "Vorhandene Datenpools"
        '
        'RibbonPageGroup3
        '
        Me.RibbonPageGroup3.ItemLinks.Add(Me.BarStaticItem3)
        Me.RibbonPageGroup3.ItemLinks.Add(Me.RACF_Pool)
        Me.RibbonPageGroup3.ItemLinks.Add(Me.bbiRACF)
        Me.RibbonPageGroup3.Name = "RibbonPageGroup3"
        Me.RibbonPageGroup3.Text = "RibbonPageGroup3"
        '
        'RibbonStatusBar
        '
        Me.RibbonStatusBar.ItemLinks.Add(Me.staticCopyright)
        Me.RibbonStatusBar.Location = New System.Drawing.Point(0, 648)
        Me.RibbonStatusBar.Name = "RibbonStatusBar"
        Me.RibbonStatusBar.Ribbon = Me.RibbonControl
        Me.RibbonStatusBar.Size = New System.Drawing.Size(1494, 31)
        '
        'XtraOpenFileDialog1
        '
        Me.XtraOpenFileDialog1.FileName = "XtraOpenFileDialog1"
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'WebBrowser1
        '
        Me.WebBrowser1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.WebBrowser1.Location = New System.Drawing.Point(0, 143)
        Me.WebBrowser1.MinimumSize = New System.Drawing.Size(20, 20)
        Me.WebBrowser1.Name = "WebBrowser1"
        Me.WebBrowser1.Size = New System.Drawing.Size(1494, 505)
        Me.WebBrowser1.TabIndex = 2
        Me.WebBrowser1.Visible = False
        '
        'BarStaticItem2
        '
        Me.BarStaticItem2.Caption = "Kurs-Datenpool"
        Me.BarStaticItem2.Id = 9
        Me.BarStaticItem2.Name = "BarStaticItem2"
        '
        'RibbonMainForm1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1494, 679)
        Me.Controls.Add(Me.WebBrowser1)
        Me.Controls.Add(Me.RibbonStatusBar)
        Me.Controls.Add(Me.RibbonControl)
        Me.IconOptions.Icon = CType(resources.GetObject("RibbonMainForm1.IconOptions.Icon"), System.Drawing.Icon)
        Me.Name = "RibbonMainForm1"
        Me.Ribbon = Me.RibbonControl
        Me.StatusBar = Me.RibbonStatusBar
        Me.Text = "MIDETRA-Miner"
        CType(Me.RibbonControl, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents RibbonControl As DevExpress.XtraBars.Ribbon.RibbonControl
    Friend WithEvents RibbonPage1 As DevExpress.XtraBars.Ribbon.RibbonPage
    Friend WithEvents RibbonPageGroup1 As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents RibbonStatusBar As DevExpress.XtraBars.Ribbon.RibbonStatusBar
    Friend WithEvents BtnOpenKURS_Datapool As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents XtraOpenFileDialog1 As DevExpress.XtraEditors.XtraOpenFileDialog
    Friend WithEvents BtnReports As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents staticCopyright As DevExpress.XtraBars.BarStaticItem
    Friend WithEvents OpenFileDialog1 As OpenFileDialog
    Friend WithEvents KURS_Datenpool As DevExpress.XtraBars.BarStaticItem
    Friend WithEvents RibbonPageGroup2 As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents BarStaticItem1 As DevExpress.XtraBars.BarStaticItem
    Friend WithEvents WebBrowser1 As WebBrowser
    Friend WithEvents btnTest As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BarStaticItem3 As DevExpress.XtraBars.BarStaticItem
    Friend WithEvents RACF_Pool As DevExpress.XtraBars.BarStaticItem
    Friend WithEvents bbiRACF As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents RibbonPageGroup3 As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents BarStaticItem2 As DevExpress.XtraBars.BarStaticItem
End Class
End Namespace
