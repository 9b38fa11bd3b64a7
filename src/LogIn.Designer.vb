<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LogIn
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(LogIn))
        Me.userLabel = New System.Windows.Forms.Label()
        Me.passLabel = New System.Windows.Forms.Label()
        Me.userTextBox = New System.Windows.Forms.TextBox()
        Me.passTextBox = New System.Windows.Forms.TextBox()
        Me.acptButton = New System.Windows.Forms.Button()
        Me.statusLabel = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'userLabel
        '
        Me.userLabel.AutoSize = True
        Me.userLabel.BackColor = System.Drawing.Color.Transparent
        Me.userLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Bold)
        Me.userLabel.ForeColor = System.Drawing.Color.Navy
        Me.userLabel.Location = New System.Drawing.Point(136, 49)
        Me.userLabel.Name = "userLabel"
        Me.userLabel.Size = New System.Drawing.Size(93, 25)
        Me.userLabel.TabIndex = 0
        Me.userLabel.Text = "Usuario"
        '
        'passLabel
        '
        Me.passLabel.AutoSize = True
        Me.passLabel.BackColor = System.Drawing.Color.Transparent
        Me.passLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Bold)
        Me.passLabel.ForeColor = System.Drawing.Color.Navy
        Me.passLabel.Location = New System.Drawing.Point(98, 94)
        Me.passLabel.Name = "passLabel"
        Me.passLabel.Size = New System.Drawing.Size(133, 25)
        Me.passLabel.TabIndex = 0
        Me.passLabel.Text = "Contraseña"
        '
        'userTextBox
        '
        Me.userTextBox.BackColor = System.Drawing.SystemColors.InactiveCaption
        Me.userTextBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.userTextBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.userTextBox.Location = New System.Drawing.Point(252, 47)
        Me.userTextBox.Name = "userTextBox"
        Me.userTextBox.Size = New System.Drawing.Size(181, 31)
        Me.userTextBox.TabIndex = 1
        '
        'passTextBox
        '
        Me.passTextBox.BackColor = System.Drawing.SystemColors.InactiveCaption
        Me.passTextBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.passTextBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 18.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.passTextBox.Location = New System.Drawing.Point(252, 89)
        Me.passTextBox.Name = "passTextBox"
        Me.passTextBox.PasswordChar = Global.Microsoft.VisualBasic.ChrW(9679)
        Me.passTextBox.Size = New System.Drawing.Size(181, 35)
        Me.passTextBox.TabIndex = 2
        '
        'acptButton
        '
        Me.acptButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Bold)
        Me.acptButton.ForeColor = System.Drawing.Color.Navy
        Me.acptButton.Location = New System.Drawing.Point(303, 147)
        Me.acptButton.Name = "acptButton"
        Me.acptButton.Size = New System.Drawing.Size(130, 34)
        Me.acptButton.TabIndex = 3
        Me.acptButton.Text = "Aceptar"
        Me.acptButton.UseVisualStyleBackColor = True
        '
        'statusLabel
        '
        Me.statusLabel.AutoSize = True
        Me.statusLabel.BackColor = System.Drawing.Color.Transparent
        Me.statusLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.statusLabel.ForeColor = System.Drawing.Color.Maroon
        Me.statusLabel.Location = New System.Drawing.Point(68, 183)
        Me.statusLabel.Name = "statusLabel"
        Me.statusLabel.Size = New System.Drawing.Size(0, 25)
        Me.statusLabel.TabIndex = 5
        '
        'LogIn
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImage = Global.SEPA.My.Resources.Resources.puzzle_llave_peq_1
        Me.ClientSize = New System.Drawing.Size(544, 229)
        Me.Controls.Add(Me.statusLabel)
        Me.Controls.Add(Me.acptButton)
        Me.Controls.Add(Me.userLabel)
        Me.Controls.Add(Me.passTextBox)
        Me.Controls.Add(Me.passLabel)
        Me.Controls.Add(Me.userTextBox)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Name = "LogIn"
        Me.Text = "GENERAROR FICHEROS SEPA"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents userLabel As System.Windows.Forms.Label
    Friend WithEvents passLabel As System.Windows.Forms.Label
    Friend WithEvents userTextBox As System.Windows.Forms.TextBox
    Friend WithEvents passTextBox As System.Windows.Forms.TextBox
    Friend WithEvents acptButton As System.Windows.Forms.Button
    Friend WithEvents statusLabel As System.Windows.Forms.Label

End Class
