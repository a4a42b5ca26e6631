<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form remplace la méthode Dispose pour nettoyer la liste des composants.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem2 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuAbout As System.Windows.Forms.MenuItem
    Friend WithEvents mnuClose As System.Windows.Forms.MenuItem
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lstShard As System.Windows.Forms.ListBox
    Friend WithEvents cmdExecuter As System.Windows.Forms.Button
    Friend WithEvents cmdSiteWeb As System.Windows.Forms.Button
    Friend WithEvents lblVersion As System.Windows.Forms.Label
    Friend WithEvents mnuVerif As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem6 As System.Windows.Forms.MenuItem
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents pctLogo As System.Windows.Forms.PictureBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents txtConsole As System.Windows.Forms.TextBox
    Friend WithEvents fblUoDir As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents MenuItem4 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuViewConfig As System.Windows.Forms.MenuItem
    Friend WithEvents mnuUninstall As System.Windows.Forms.MenuItem
    Friend WithEvents mnuAjout As System.Windows.Forms.MenuItem
    Friend WithEvents mnuUoDirChange As System.Windows.Forms.MenuItem

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form.
    'Elle peut être modifiée à l'aide du Concepteur Windows Form uniquement. 
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.MainMenu1 = New System.Windows.Forms.MainMenu(Me.components)
        Me.MenuItem1 = New System.Windows.Forms.MenuItem
        Me.mnuVerif = New System.Windows.Forms.MenuItem
        Me.MenuItem6 = New System.Windows.Forms.MenuItem
        Me.mnuClose = New System.Windows.Forms.MenuItem
        Me.MenuItem4 = New System.Windows.Forms.MenuItem
        Me.mnuUoDirChange = New System.Windows.Forms.MenuItem
        Me.mnuViewConfig = New System.Windows.Forms.MenuItem
        Me.mnuUninstall = New System.Windows.Forms.MenuItem
        Me.MenuItem2 = New System.Windows.Forms.MenuItem
        Me.mnuAbout = New System.Windows.Forms.MenuItem
        Me.Label1 = New System.Windows.Forms.Label
        Me.lblVersion = New System.Windows.Forms.Label
        Me.pctLogo = New System.Windows.Forms.PictureBox
        Me.lstShard = New System.Windows.Forms.ListBox
        Me.cmdSiteWeb = New System.Windows.Forms.Button
        Me.cmdExecuter = New System.Windows.Forms.Button
        Me.Label2 = New System.Windows.Forms.Label
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.txtConsole = New System.Windows.Forms.TextBox
        Me.fblUoDir = New System.Windows.Forms.FolderBrowserDialog
        Me.mnuAjout = New System.Windows.Forms.MenuItem
        CType(Me.pctLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'MainMenu1
        '
        Me.MainMenu1.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MenuItem1, Me.MenuItem4, Me.MenuItem2})
        '
        'MenuItem1
        '
        Me.MenuItem1.Index = 0
        Me.MenuItem1.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuAjout, Me.MenuItem6, Me.mnuClose})
        Me.MenuItem1.Text = "&Configuration"
        '
        'mnuVerif
        '
        Me.mnuVerif.Index = 2
        Me.mnuVerif.Text = "&Vérification des fichiers du serveur en cours"
        '
        'MenuItem6
        '
        Me.MenuItem6.Index = 1
        Me.MenuItem6.Text = "-"
        '
        'mnuClose
        '
        Me.mnuClose.Index = 2
        Me.mnuClose.Text = "&Quitter"
        '
        'MenuItem4
        '
        Me.MenuItem4.Index = 1
        Me.MenuItem4.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuUoDirChange, Me.mnuViewConfig, Me.mnuVerif, Me.mnuUninstall})
        Me.MenuItem4.Text = "&Options avancés"
        '
        'mnuUoDirChange
        '
        Me.mnuUoDirChange.Index = 0
        Me.mnuUoDirChange.Text = "&Modification du répertoire Ultima Online.."
        '
        'mnuViewConfig
        '
        Me.mnuViewConfig.Enabled = False
        Me.mnuViewConfig.Index = 1
        Me.mnuViewConfig.Text = "&Voir la configuration du serveur en cours..."
        '
        'mnuUninstall
        '
        Me.mnuUninstall.Enabled = False
        Me.mnuUninstall.Index = 3
        Me.mnuUninstall.Text = "&Désintallation du serveur en cours"
        '
        'MenuItem2
        '
        Me.MenuItem2.Index = 2
        Me.MenuItem2.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuAbout})
        Me.MenuItem2.Text = "&Aide"
        '
        'mnuAbout
        '
        Me.mnuAbout.Index = 0
        Me.mnuAbout.Text = "&À propos de Connection"
        '
        'Label1
        '
        Me.Label1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Label1.Location = New System.Drawing.Point(8, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(192, 240)
        Me.Label1.TabIndex = 0
        '
        'lblVersion
        '
        Me.lblVersion.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblVersion.Location = New System.Drawing.Point(16, 40)
        Me.lblVersion.Name = "lblVersion"
        Me.lblVersion.Size = New System.Drawing.Size(168, 16)
        Me.lblVersion.TabIndex = 2
        Me.lblVersion.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pctLogo
        '
        Me.pctLogo.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pctLogo.Image = CType(resources.GetObject("pctLogo.Image"), System.Drawing.Image)
        Me.pctLogo.Location = New System.Drawing.Point(16, 64)
        Me.pctLogo.Name = "pctLogo"
        Me.pctLogo.Size = New System.Drawing.Size(175, 55)
        Me.pctLogo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.pctLogo.TabIndex = 3
        Me.pctLogo.TabStop = False
        '
        'lstShard
        '
        Me.lstShard.BackColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lstShard.ForeColor = System.Drawing.Color.White
        Me.lstShard.Location = New System.Drawing.Point(16, 128)
        Me.lstShard.Name = "lstShard"
        Me.lstShard.Size = New System.Drawing.Size(176, 82)
        Me.lstShard.TabIndex = 4
        '
        'cmdSiteWeb
        '
        Me.cmdSiteWeb.Location = New System.Drawing.Point(16, 216)
        Me.cmdSiteWeb.Name = "cmdSiteWeb"
        Me.cmdSiteWeb.Size = New System.Drawing.Size(80, 24)
        Me.cmdSiteWeb.TabIndex = 5
        Me.cmdSiteWeb.Text = "Site Web"
        '
        'cmdExecuter
        '
        Me.cmdExecuter.Location = New System.Drawing.Point(112, 216)
        Me.cmdExecuter.Name = "cmdExecuter"
        Me.cmdExecuter.Size = New System.Drawing.Size(80, 24)
        Me.cmdExecuter.TabIndex = 6
        Me.cmdExecuter.Text = "Exécuter"
        '
        'Label2
        '
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(16, 16)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(168, 16)
        Me.Label2.TabIndex = 9
        Me.Label2.Text = "Connection .NET"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox1.Controls.Add(Me.txtConsole)
        Me.GroupBox1.Location = New System.Drawing.Point(206, 8)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(321, 240)
        Me.GroupBox1.TabIndex = 10
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Console"
        '
        'txtConsole
        '
        Me.txtConsole.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtConsole.Location = New System.Drawing.Point(8, 16)
        Me.txtConsole.Multiline = True
        Me.txtConsole.Name = "txtConsole"
        Me.txtConsole.ReadOnly = True
        Me.txtConsole.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtConsole.Size = New System.Drawing.Size(305, 216)
        Me.txtConsole.TabIndex = 0
        '
        'mnuAjout
        '
        Me.mnuAjout.Index = 0
        Me.mnuAjout.Text = "Nouveau serveur..."
        '
        'frmMain
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(537, 260)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.cmdExecuter)
        Me.Controls.Add(Me.cmdSiteWeb)
        Me.Controls.Add(Me.lstShard)
        Me.Controls.Add(Me.pctLogo)
        Me.Controls.Add(Me.lblVersion)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Menu = Me.MainMenu1
        Me.MinimizeBox = False
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Connection"
        CType(Me.pctLogo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

End Class
