<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainForm
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainForm))
        Me.NoPriceChange = New System.Windows.Forms.RadioButton()
        Me.PriceChange = New System.Windows.Forms.RadioButton()
        Me.cmdStart = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.Hinweis = New System.Windows.Forms.ToolTip(Me.components)
        Me.Einstellungen = New System.Windows.Forms.GroupBox()
        Me.HelpText = New System.Windows.Forms.RichTextBox()
        Me.Header = New System.Windows.Forms.Label()
        Me.Einstellungen.SuspendLayout()
        Me.SuspendLayout()
        '
        'NoPriceChange
        '
        Me.NoPriceChange.AutoSize = True
        Me.NoPriceChange.Checked = True
        Me.NoPriceChange.Location = New System.Drawing.Point(17, 27)
        Me.NoPriceChange.Name = "NoPriceChange"
        Me.NoPriceChange.Size = New System.Drawing.Size(142, 17)
        Me.NoPriceChange.TabIndex = 0
        Me.NoPriceChange.TabStop = True
        Me.NoPriceChange.Text = "Keine Preisanpassungen"
        Me.Hinweis.SetToolTip(Me.NoPriceChange, "Die Brutto-Preise der Dienstleistungen und Produkte bleiben" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "gleich. Sie können Ihren Kunden aber einen Rabat" &
        "t beim " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Kassieren gewähren (in Kasse Rabatt hinzufügen - z.B. 2% ).")
        Me.NoPriceChange.UseVisualStyleBackColor = True
        '
        'PriceChange
        '
        Me.PriceChange.AutoSize = True
        Me.PriceChange.Location = New System.Drawing.Point(17, 50)
        Me.PriceChange.Name = "PriceChange"
        Me.PriceChange.Size = New System.Drawing.Size(181, 17)
        Me.PriceChange.TabIndex = 1
        Me.PriceChange.Text = "Preislisten automatisch anpassen"
        Me.Hinweis.SetToolTip(Me.PriceChange, "Alle Preise für Dienstleistungen und Produkte werden" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "automatisch" &
        " angepasst. Die Berechnung erfolgt nach" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "folgendem Sc" &
        "hema:" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Neu" &
        "er Preis = Alter Preis / 1.19 * 1.16")
        Me.PriceChange.UseVisualStyleBackColor = True
        '
        'cmdStart
        '
        Me.cmdStart.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.cmdStart.BackColor = System.Drawing.Color.LightGreen
        Me.cmdStart.Location = New System.Drawing.Point(259, 386)
        Me.cmdStart.Name = "cmdStart"
        Me.cmdStart.Size = New System.Drawing.Size(75, 35)
        Me.cmdStart.TabIndex = 3
        Me.cmdStart.Text = "START"
        Me.Hinweis.SetToolTip(Me.cmdStart, "Umstellung der MwSt/USt starten" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Das Fenster schließt sich danach")
        Me.cmdStart.UseVisualStyleBackColor = False
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.cmdCancel.Location = New System.Drawing.Point(360, 386)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(75, 35)
        Me.cmdCancel.TabIndex = 4
        Me.cmdCancel.Text = "Abbruch"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'Hinweis
        '
        Me.Hinweis.IsBalloon = True
        Me.Hinweis.ToolTipTitle = "Hinweis zu den Preisen"
        '
        'Einstellungen
        '
        Me.Einstellungen.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Einstellungen.BackColor = System.Drawing.SystemColors.GradientInactiveCaption
        Me.Einstellungen.Controls.Add(Me.NoPriceChange)
        Me.Einstellungen.Controls.Add(Me.PriceChange)
        Me.Einstellungen.Location = New System.Drawing.Point(39, 273)
        Me.Einstellungen.Name = "Einstellungen"
        Me.Einstellungen.Size = New System.Drawing.Size(637, 96)
        Me.Einstellungen.TabIndex = 8
        Me.Einstellungen.TabStop = False
        Me.Einstellungen.Text = "Einstellungen"
        '
        'HelpText
        '
        Me.HelpText.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.HelpText.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.HelpText.Location = New System.Drawing.Point(39, 53)
        Me.HelpText.Name = "HelpText"
        Me.HelpText.ReadOnly = True
        Me.HelpText.Size = New System.Drawing.Size(637, 204)
        Me.HelpText.TabIndex = 9
        Me.HelpText.Text = resources.GetString("HelpText.Text")
        '
        'Header
        '
        Me.Header.AutoSize = True
        Me.Header.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold)
        Me.Header.Location = New System.Drawing.Point(36, 24)
        Me.Header.Name = "Header"
        Me.Header.Size = New System.Drawing.Size(268, 20)
        Me.Header.TabIndex = 10
        Me.Header.Text = "Zurückstellen auf alte MwSt/USt"
        '
        'MainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(713, 433)
        Me.Controls.Add(Me.Header)
        Me.Controls.Add(Me.HelpText)
        Me.Controls.Add(Me.Einstellungen)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdStart)
        Me.Name = "MainForm"
        Me.Text = "Calrodex - Corona MwSt/USt Anpassung - DEUTSCHLAND"
        Me.Einstellungen.ResumeLayout(False)
        Me.Einstellungen.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents NoPriceChange As System.Windows.Forms.RadioButton
    Friend WithEvents PriceChange As System.Windows.Forms.RadioButton
    Friend WithEvents cmdStart As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents Hinweis As System.Windows.Forms.ToolTip
    Friend WithEvents Einstellungen As Windows.Forms.GroupBox
    Friend WithEvents HelpText As Windows.Forms.RichTextBox
    Friend WithEvents Header As Windows.Forms.Label
End Class
