<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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
        Me.components = New System.ComponentModel.Container()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.MSIConnect = New System.Windows.Forms.ToolStripMenuItem()
        Me.MSIDisconnect = New System.Windows.Forms.ToolStripMenuItem()
        Me.MSIHilfe = New System.Windows.Forms.ToolStripMenuItem()
        Me.MSIOption = New System.Windows.Forms.ToolStripMenuItem()
        Me.CBConnect = New System.Windows.Forms.ToolStripMenuItem()
        Me.CBTop = New System.Windows.Forms.ToolStripMenuItem()
        Me.CBPos = New System.Windows.Forms.ToolStripMenuItem()
        Me.CBMin = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.CBAnim = New System.Windows.Forms.ToolStripMenuItem()
        Me.AutoWeiter = New System.Windows.Forms.Button()
        Me.BTextur = New System.Windows.Forms.Button()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.BStop = New System.Windows.Forms.Button()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.BWeiter = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.BStartGleis = New System.Windows.Forms.Button()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'MenuStrip1
        '
        Me.MenuStrip1.BackColor = System.Drawing.SystemColors.ButtonHighlight
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MSIConnect, Me.MSIDisconnect, Me.MSIHilfe, Me.MSIOption})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.ShowItemToolTips = True
        Me.MenuStrip1.Size = New System.Drawing.Size(181, 24)
        Me.MenuStrip1.TabIndex = 63
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'MSIConnect
        '
        Me.MSIConnect.Image = My.Resources.Resources.connect
        Me.MSIConnect.Name = "MSIConnect"
        Me.MSIConnect.Size = New System.Drawing.Size(28, 20)
        Me.MSIConnect.ToolTipText = "Schnittstelle Verbindung aufbauen"
        '
        'MSIDisconnect
        '
        Me.MSIDisconnect.Image = My.Resources.Resources.disconnect
        Me.MSIDisconnect.Name = "MSIDisconnect"
        Me.MSIDisconnect.Size = New System.Drawing.Size(28, 20)
        Me.MSIDisconnect.ToolTipText = "Schnittstelle Verbindung trennen"
        '
        'MSIHilfe
        '
        Me.MSIHilfe.Name = "MSIHilfe"
        Me.MSIHilfe.Size = New System.Drawing.Size(44, 20)
        Me.MSIHilfe.Text = "Hilfe"
        Me.MSIHilfe.ToolTipText = "Hilfe anzeigen"
        '
        'MSIOption
        '
        Me.MSIOption.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CBConnect, Me.CBTop, Me.CBPos, Me.CBMin, Me.ToolStripSeparator1, Me.CBAnim})
        Me.MSIOption.Name = "MSIOption"
        Me.MSIOption.Size = New System.Drawing.Size(69, 20)
        Me.MSIOption.Text = "Optionen"
        Me.MSIOption.ToolTipText = "Einstellungen / Optionen"
        '
        'CBConnect
        '
        Me.CBConnect.Checked = True
        Me.CBConnect.CheckOnClick = True
        Me.CBConnect.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CBConnect.Name = "CBConnect"
        Me.CBConnect.Size = New System.Drawing.Size(291, 22)
        Me.CBConnect.Text = "Automatisch Verbinden"
        '
        'CBTop
        '
        Me.CBTop.Checked = True
        Me.CBTop.CheckOnClick = True
        Me.CBTop.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CBTop.Name = "CBTop"
        Me.CBTop.Size = New System.Drawing.Size(291, 22)
        Me.CBTop.Text = "Immer im Vordergrund"
        '
        'CBPos
        '
        Me.CBPos.Checked = True
        Me.CBPos.CheckOnClick = True
        Me.CBPos.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CBPos.Name = "CBPos"
        Me.CBPos.Size = New System.Drawing.Size(291, 22)
        Me.CBPos.Text = "Fensterposition merken"
        '
        'CBMin
        '
        Me.CBMin.CheckOnClick = True
        Me.CBMin.Name = "CBMin"
        Me.CBMin.Size = New System.Drawing.Size(291, 22)
        Me.CBMin.Text = "Minimiert starten"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(288, 6)
        '
        'CBAnim
        '
        Me.CBAnim.Checked = True
        Me.CBAnim.CheckOnClick = True
        Me.CBAnim.CheckState = System.Windows.Forms.CheckState.Indeterminate
        Me.CBAnim.Name = "CBAnim"
        Me.CBAnim.Size = New System.Drawing.Size(291, 22)
        Me.CBAnim.Text = "MBS Animation: Einstellung nicht ändern"
        '
        'AutoWeiter
        '
        Me.AutoWeiter.Location = New System.Drawing.Point(18, 191)
        Me.AutoWeiter.Name = "AutoWeiter"
        Me.AutoWeiter.Size = New System.Drawing.Size(93, 23)
        Me.AutoWeiter.TabIndex = 86
        Me.AutoWeiter.Text = "Auto Weiter"
        Me.AutoWeiter.UseVisualStyleBackColor = True
        '
        'BTextur
        '
        Me.BTextur.Location = New System.Drawing.Point(18, 325)
        Me.BTextur.Name = "BTextur"
        Me.BTextur.Size = New System.Drawing.Size(117, 23)
        Me.BTextur.TabIndex = 85
        Me.BTextur.Text = "Textur zurücksetzen"
        Me.BTextur.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.BackColor = System.Drawing.Color.MistyRose
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(5, 385)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(173, 45)
        Me.Label6.TabIndex = 84
        Me.Label6.Text = "Achtung! " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Alle Gleise müssen eindeutige" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Namen haben"
        '
        'BStop
        '
        Me.BStop.Enabled = False
        Me.BStop.Location = New System.Drawing.Point(18, 282)
        Me.BStop.Name = "BStop"
        Me.BStop.Size = New System.Drawing.Size(117, 23)
        Me.BStop.TabIndex = 83
        Me.BStop.Text = "Suche beenden"
        Me.BStop.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(15, 106)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(48, 13)
        Me.Label5.TabIndex = 82
        Me.Label5.Text = "Folgend:"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(21, 80)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(42, 13)
        Me.Label4.TabIndex = 81
        Me.Label4.Text = "Zuletzt:"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(111, 157)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(0, 13)
        Me.Label3.TabIndex = 80
        '
        'BWeiter
        '
        Me.BWeiter.Enabled = False
        Me.BWeiter.Location = New System.Drawing.Point(18, 147)
        Me.BWeiter.Name = "BWeiter"
        Me.BWeiter.Size = New System.Drawing.Size(75, 23)
        Me.BWeiter.TabIndex = 79
        Me.BWeiter.Text = "Weiter"
        Me.BWeiter.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(65, 106)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(61, 13)
        Me.Label2.TabIndex = 78
        Me.Label2.Text = "========="
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(65, 80)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(61, 13)
        Me.Label1.TabIndex = 77
        Me.Label1.Text = "========="
        '
        'BStartGleis
        '
        Me.BStartGleis.Location = New System.Drawing.Point(20, 31)
        Me.BStartGleis.Name = "BStartGleis"
        Me.BStartGleis.Size = New System.Drawing.Size(75, 23)
        Me.BStartGleis.TabIndex = 76
        Me.BStartGleis.Text = "Start Gleis"
        Me.BStartGleis.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(181, 441)
        Me.Controls.Add(Me.AutoWeiter)
        Me.Controls.Add(Me.BTextur)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.BStop)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.BWeiter)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.BStartGleis)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Name = "Form1"
        Me.Text = "Form1"
        Me.TopMost = True
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents MSIConnect As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MSIDisconnect As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MSIHilfe As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MSIOption As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CBConnect As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CBTop As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CBPos As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CBMin As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents CBAnim As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AutoWeiter As System.Windows.Forms.Button
    Friend WithEvents BTextur As System.Windows.Forms.Button
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents BStop As System.Windows.Forms.Button
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents BWeiter As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents BStartGleis As System.Windows.Forms.Button
    Friend WithEvents Timer1 As System.Windows.Forms.Timer

End Class
