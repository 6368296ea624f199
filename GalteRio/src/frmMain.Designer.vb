<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.txtLog = New System.Windows.Forms.TextBox()
        Me.txtReply = New System.Windows.Forms.TextBox()
        Me.btnInstalla = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'txtLog
        '
        Me.txtLog.Location = New System.Drawing.Point(12, 12)
        Me.txtLog.Multiline = True
        Me.txtLog.Name = "txtLog"
        Me.txtLog.ReadOnly = True
        Me.txtLog.Size = New System.Drawing.Size(300, 120)
        Me.txtLog.TabIndex = 0
        '
        'txtReply
        '
        Me.txtReply.Location = New System.Drawing.Point(318, 12)
        Me.txtReply.Multiline = True
        Me.txtReply.Name = "txtReply"
        Me.txtReply.ReadOnly = True
        Me.txtReply.Size = New System.Drawing.Size(120, 120)
        Me.txtReply.TabIndex = 1
        '
        'btnInstalla
        '
        Me.btnInstalla.Location = New System.Drawing.Point(338, 140)
        Me.btnInstalla.Name = "btnInstalla"
        Me.btnInstalla.Size = New System.Drawing.Size(100, 23)
        Me.btnInstalla.TabIndex = 2
        Me.btnInstalla.Text = "Installa"
        Me.btnInstalla.UseVisualStyleBackColor = True
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(450, 175)
        Me.Controls.Add(Me.btnInstalla)
        Me.Controls.Add(Me.txtReply)
        Me.Controls.Add(Me.txtLog)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "GalteRio"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtLog As System.Windows.Forms.TextBox
    Friend WithEvents txtReply As System.Windows.Forms.TextBox
    Friend WithEvents btnInstalla As System.Windows.Forms.Button
End Class
