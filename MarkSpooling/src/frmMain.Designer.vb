<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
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

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.FSW = New System.IO.FileSystemWatcher()
        Me.Time = New System.Windows.Forms.Timer(Me.components)
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        ' Mono's NotifyIcon does not add itself to the container: added here, it is disposed with the
        ' form and not by a finalizer after X is gone, which hangs or crashes the exit with a tray.
        Me.components.Add(Me.NotifyIcon1)
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ApriToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.CartelleToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SistemaToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.SpoolingInputToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SpoolingOutpuToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MarkToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.EsciToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.txtTimer2 = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.ckAutoDel = New System.Windows.Forms.CheckBox()
        Me.btnOUT = New System.Windows.Forms.Button()
        Me.txtSpoolOUT = New System.Windows.Forms.TextBox()
        Me.btnSpooling = New System.Windows.Forms.Button()
        Me.txtSpoolIn = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.btnFerma = New System.Windows.Forms.Button()
        Me.btnAvvia = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.PictureBox2 = New System.Windows.Forms.PictureBox()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.ckAddValue = New System.Windows.Forms.CheckBox()
        Me.txtEstenzione = New System.Windows.Forms.TextBox()
        CType(Me.FSW, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ContextMenuStrip1.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.Panel1.SuspendLayout()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'FSW
        '
        Me.FSW.EnableRaisingEvents = True
        Me.FSW.SynchronizingObject = Me
        '
        'Time
        '
        Me.Time.Interval = 5000
        '
        'NotifyIcon1
        '
        Me.NotifyIcon1.ContextMenuStrip = Me.ContextMenuStrip1
        Me.NotifyIcon1.Icon = CType(resources.GetObject("NotifyIcon1.Icon"), System.Drawing.Icon)
        Me.NotifyIcon1.Text = "Mark AutoPlot"
        Me.NotifyIcon1.Visible = True
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ApriToolStripMenuItem, Me.ToolStripSeparator1, Me.CartelleToolStripMenuItem, Me.MarkToolStripMenuItem, Me.ToolStripSeparator2, Me.EsciToolStripMenuItem})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(115, 104)
        '
        'ApriToolStripMenuItem
        '
        Me.ApriToolStripMenuItem.Name = "ApriToolStripMenuItem"
        Me.ApriToolStripMenuItem.Size = New System.Drawing.Size(114, 22)
        Me.ApriToolStripMenuItem.Text = "Apri"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(111, 6)
        '
        'CartelleToolStripMenuItem
        '
        Me.CartelleToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SistemaToolStripMenuItem, Me.ToolStripSeparator3, Me.SpoolingInputToolStripMenuItem, Me.SpoolingOutpuToolStripMenuItem})
        Me.CartelleToolStripMenuItem.Name = "CartelleToolStripMenuItem"
        Me.CartelleToolStripMenuItem.Size = New System.Drawing.Size(114, 22)
        Me.CartelleToolStripMenuItem.Text = "Cartelle"
        '
        'SistemaToolStripMenuItem
        '
        Me.SistemaToolStripMenuItem.Name = "SistemaToolStripMenuItem"
        Me.SistemaToolStripMenuItem.Size = New System.Drawing.Size(162, 22)
        Me.SistemaToolStripMenuItem.Text = "Sistema"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(159, 6)
        '
        'SpoolingInputToolStripMenuItem
        '
        Me.SpoolingInputToolStripMenuItem.Name = "SpoolingInputToolStripMenuItem"
        Me.SpoolingInputToolStripMenuItem.Size = New System.Drawing.Size(162, 22)
        Me.SpoolingInputToolStripMenuItem.Text = "Spooling Input"
        '
        'SpoolingOutpuToolStripMenuItem
        '
        Me.SpoolingOutpuToolStripMenuItem.Name = "SpoolingOutpuToolStripMenuItem"
        Me.SpoolingOutpuToolStripMenuItem.Size = New System.Drawing.Size(162, 22)
        Me.SpoolingOutpuToolStripMenuItem.Text = "Spooling Output"
        '
        'MarkToolStripMenuItem
        '
        Me.MarkToolStripMenuItem.Name = "MarkToolStripMenuItem"
        Me.MarkToolStripMenuItem.Size = New System.Drawing.Size(114, 22)
        Me.MarkToolStripMenuItem.Text = "Mark"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(111, 6)
        '
        'EsciToolStripMenuItem
        '
        Me.EsciToolStripMenuItem.Name = "EsciToolStripMenuItem"
        Me.EsciToolStripMenuItem.Size = New System.Drawing.Size(114, 22)
        Me.EsciToolStripMenuItem.Text = "Esci"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.txtEstenzione)
        Me.GroupBox1.Controls.Add(Me.ckAddValue)
        Me.GroupBox1.Controls.Add(Me.txtTimer2)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.ckAutoDel)
        Me.GroupBox1.Controls.Add(Me.btnOUT)
        Me.GroupBox1.Controls.Add(Me.txtSpoolOUT)
        Me.GroupBox1.Controls.Add(Me.btnSpooling)
        Me.GroupBox1.Controls.Add(Me.txtSpoolIn)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Enabled = False
        Me.GroupBox1.Location = New System.Drawing.Point(12, 153)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(416, 188)
        Me.GroupBox1.TabIndex = 3
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Gestione Spooling"
        '
        'txtTimer2
        '
        Me.txtTimer2.Location = New System.Drawing.Point(203, 160)
        Me.txtTimer2.Name = "txtTimer2"
        Me.txtTimer2.Size = New System.Drawing.Size(63, 21)
        Me.txtTimer2.TabIndex = 10
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 163)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(191, 13)
        Me.Label3.TabIndex = 9
        Me.Label3.Text = "Tempo di cancellazione file (ms)"
        '
        'ckAutoDel
        '
        Me.ckAutoDel.AutoSize = True
        Me.ckAutoDel.Location = New System.Drawing.Point(15, 94)
        Me.ckAutoDel.Name = "ckAutoDel"
        Me.ckAutoDel.Size = New System.Drawing.Size(251, 17)
        Me.ckAutoDel.TabIndex = 8
        Me.ckAutoDel.Text = "Cancella il file ISO dopo la conversione"
        Me.ckAutoDel.UseVisualStyleBackColor = True
        '
        'btnOUT
        '
        Me.btnOUT.Location = New System.Drawing.Point(360, 66)
        Me.btnOUT.Name = "btnOUT"
        Me.btnOUT.Size = New System.Drawing.Size(44, 21)
        Me.btnOUT.TabIndex = 7
        Me.btnOUT.Text = "..."
        Me.btnOUT.UseVisualStyleBackColor = True
        '
        'txtSpoolOUT
        '
        Me.txtSpoolOUT.Location = New System.Drawing.Point(15, 66)
        Me.txtSpoolOUT.Name = "txtSpoolOUT"
        Me.txtSpoolOUT.Size = New System.Drawing.Size(338, 21)
        Me.txtSpoolOUT.TabIndex = 6
        '
        'btnSpooling
        '
        Me.btnSpooling.Location = New System.Drawing.Point(360, 39)
        Me.btnSpooling.Name = "btnSpooling"
        Me.btnSpooling.Size = New System.Drawing.Size(44, 21)
        Me.btnSpooling.TabIndex = 5
        Me.btnSpooling.Text = "..."
        Me.btnSpooling.UseVisualStyleBackColor = True
        '
        'txtSpoolIn
        '
        Me.txtSpoolIn.Location = New System.Drawing.Point(15, 39)
        Me.txtSpoolIn.Name = "txtSpoolIn"
        Me.txtSpoolIn.Size = New System.Drawing.Size(338, 21)
        Me.txtSpoolIn.TabIndex = 4
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 22)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(82, 13)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Spooling ISO"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.btnClose)
        Me.GroupBox2.Controls.Add(Me.btnFerma)
        Me.GroupBox2.Controls.Add(Me.btnAvvia)
        Me.GroupBox2.Location = New System.Drawing.Point(12, 347)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(416, 50)
        Me.GroupBox2.TabIndex = 4
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Pannello di controllo"
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(335, 20)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(75, 23)
        Me.btnClose.TabIndex = 2
        Me.btnClose.Text = "Chiudi"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'btnFerma
        '
        Me.btnFerma.Location = New System.Drawing.Point(96, 20)
        Me.btnFerma.Name = "btnFerma"
        Me.btnFerma.Size = New System.Drawing.Size(75, 23)
        Me.btnFerma.TabIndex = 1
        Me.btnFerma.Text = "Ferma"
        Me.btnFerma.UseVisualStyleBackColor = True
        '
        'btnAvvia
        '
        Me.btnAvvia.Enabled = False
        Me.btnAvvia.Location = New System.Drawing.Point(15, 20)
        Me.btnAvvia.Name = "btnAvvia"
        Me.btnAvvia.Size = New System.Drawing.Size(75, 23)
        Me.btnAvvia.TabIndex = 0
        Me.btnAvvia.Text = "Avvia"
        Me.btnAvvia.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.ForeColor = System.Drawing.SystemColors.ControlDark
        Me.Label2.Location = New System.Drawing.Point(9, 400)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(241, 13)
        Me.Label2.TabIndex = 6
        Me.Label2.Text = "Copyright GalteRio -All right is reserved."
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.Panel1.Controls.Add(Me.PictureBox2)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(442, 147)
        Me.Panel1.TabIndex = 8
        '
        'PictureBox2
        '
        Me.PictureBox2.Image = My.Resources.Resources.GalteRio
        Me.PictureBox2.Location = New System.Drawing.Point(12, 12)
        Me.PictureBox2.Name = "PictureBox2"
        Me.PictureBox2.Size = New System.Drawing.Size(416, 109)
        Me.PictureBox2.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox2.TabIndex = 8
        Me.PictureBox2.TabStop = False
        '
        'Timer1
        '
        Me.Timer1.Interval = 1000
        '
        'ckAddValue
        '
        Me.ckAddValue.AutoSize = True
        Me.ckAddValue.Location = New System.Drawing.Point(15, 117)
        Me.ckAddValue.Name = "ckAddValue"
        Me.ckAddValue.Size = New System.Drawing.Size(140, 17)
        Me.ckAddValue.TabIndex = 11
        Me.ckAddValue.Text = "Aggiungi estenzione"
        Me.ckAddValue.UseVisualStyleBackColor = True
        '
        'txtEstenzione
        '
        Me.txtEstenzione.Location = New System.Drawing.Point(161, 115)
        Me.txtEstenzione.Name = "txtEstenzione"
        Me.txtEstenzione.Size = New System.Drawing.Size(105, 21)
        Me.txtEstenzione.TabIndex = 12
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(442, 422)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Mark Spooling"
        CType(Me.FSW, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ContextMenuStrip1.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents FSW As System.IO.FileSystemWatcher
    Friend WithEvents Time As System.Windows.Forms.Timer
    Friend WithEvents NotifyIcon1 As System.Windows.Forms.NotifyIcon
    Friend WithEvents FolderBrowserDialog1 As FolderBrowserDialog
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents btnOUT As System.Windows.Forms.Button
    Friend WithEvents txtSpoolOUT As System.Windows.Forms.TextBox
    Friend WithEvents btnSpooling As System.Windows.Forms.Button
    Friend WithEvents txtSpoolIn As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents btnFerma As System.Windows.Forms.Button
    Friend WithEvents btnAvvia As System.Windows.Forms.Button
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents ContextMenuStrip1 As ContextMenuStrip
    Friend WithEvents ApriToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents Label2 As Label
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
    Friend WithEvents MarkToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As ToolStripSeparator
    Friend WithEvents EsciToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ckAutoDel As CheckBox
    Friend WithEvents txtTimer2 As TextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents CartelleToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SistemaToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator3 As ToolStripSeparator
    Friend WithEvents SpoolingInputToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SpoolingOutpuToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents txtEstenzione As System.Windows.Forms.TextBox
    Friend WithEvents ckAddValue As System.Windows.Forms.CheckBox

End Class
