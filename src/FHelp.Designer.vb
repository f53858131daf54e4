<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FHelp
    Inherits System.Windows.Forms.Form

    'Wird vom Form überschrieben, um Bereinigungen der Komponentenliste durchzuführen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.BOK = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.PeachPuff
        Me.Label1.Location = New System.Drawing.Point(12, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(329, 232)
        Me.Label1.TabIndex = 67
        Me.Label1.Text = "Hier Hilfetext eingeben                                 by Muster xx.2015" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        '
        'BOK
        '
        Me.BOK.Location = New System.Drawing.Point(14, 254)
        Me.BOK.Name = "BOK"
        Me.BOK.Size = New System.Drawing.Size(46, 23)
        Me.BOK.TabIndex = 66
        Me.BOK.Text = "OK"
        Me.BOK.UseVisualStyleBackColor = True
        '
        'FHelp
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(359, 281)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.BOK)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FHelp"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "FHelp"
        Me.TopMost = True
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents BOK As System.Windows.Forms.Button
End Class
