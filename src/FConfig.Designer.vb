<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FConfig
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
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txt_Aenderungsblock = New System.Windows.Forms.TextBox()
        Me.txt_Schriftkopfblock = New System.Windows.Forms.TextBox()
        Me.txt_Connectionstring = New System.Windows.Forms.TextBox()
        Me.cmdSave = New System.Windows.Forms.Button()
        Me.chk_SaveTDwg = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(13, 13)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(113, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Datenbankverbindung"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(13, 65)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(110, 13)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Schriftkopfblockname"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(13, 39)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(116, 13)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "Aenderungsblockname"
        '
        'txt_Aenderungsblock
        '
        Me.txt_Aenderungsblock.DataBindings.Add(New System.Windows.Forms.Binding("Text", My.MySettings.Default, "us_Aenderungsblock", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.txt_Aenderungsblock.Location = New System.Drawing.Point(132, 36)
        Me.txt_Aenderungsblock.Name = "txt_Aenderungsblock"
        Me.txt_Aenderungsblock.Size = New System.Drawing.Size(318, 20)
        Me.txt_Aenderungsblock.TabIndex = 5
        Me.txt_Aenderungsblock.Text = My.MySettings.Default.us_Aenderungsblock
        '
        'txt_Schriftkopfblock
        '
        Me.txt_Schriftkopfblock.DataBindings.Add(New System.Windows.Forms.Binding("Text", My.MySettings.Default, "us_Schriftblockname", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.txt_Schriftkopfblock.Location = New System.Drawing.Point(132, 62)
        Me.txt_Schriftkopfblock.Name = "txt_Schriftkopfblock"
        Me.txt_Schriftkopfblock.Size = New System.Drawing.Size(318, 20)
        Me.txt_Schriftkopfblock.TabIndex = 3
        Me.txt_Schriftkopfblock.Text = My.MySettings.Default.us_Schriftblockname
        '
        'txt_Connectionstring
        '
        Me.txt_Connectionstring.DataBindings.Add(New System.Windows.Forms.Binding("Text", My.MySettings.Default, "us_Connectionstring", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.txt_Connectionstring.Location = New System.Drawing.Point(132, 10)
        Me.txt_Connectionstring.Name = "txt_Connectionstring"
        Me.txt_Connectionstring.Size = New System.Drawing.Size(318, 20)
        Me.txt_Connectionstring.TabIndex = 1
        Me.txt_Connectionstring.Text = My.MySettings.Default.us_Connectionstring
        '
        'cmdSave
        '
        Me.cmdSave.Location = New System.Drawing.Point(375, 88)
        Me.cmdSave.Name = "cmdSave"
        Me.cmdSave.Size = New System.Drawing.Size(75, 23)
        Me.cmdSave.TabIndex = 6
        Me.cmdSave.Text = "Speichern"
        Me.cmdSave.UseVisualStyleBackColor = True
        '
        'chk_SaveTDwg
        '
        Me.chk_SaveTDwg.AutoSize = True
        Me.chk_SaveTDwg.Checked = My.MySettings.Default.us_SaveTDwg
        Me.chk_SaveTDwg.DataBindings.Add(New System.Windows.Forms.Binding("Checked", My.MySettings.Default, "us_SaveTDwg", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.chk_SaveTDwg.Location = New System.Drawing.Point(132, 94)
        Me.chk_SaveTDwg.Name = "chk_SaveTDwg"
        Me.chk_SaveTDwg.Size = New System.Drawing.Size(115, 17)
        Me.chk_SaveTDwg.TabIndex = 7
        Me.chk_SaveTDwg.Text = "T_DWG schreiben"
        Me.chk_SaveTDwg.UseVisualStyleBackColor = True
        '
        'FConfig
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(462, 119)
        Me.Controls.Add(Me.chk_SaveTDwg)
        Me.Controls.Add(Me.cmdSave)
        Me.Controls.Add(Me.txt_Aenderungsblock)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.txt_Schriftkopfblock)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txt_Connectionstring)
        Me.Controls.Add(Me.Label1)
        Me.Name = "FConfig"
        Me.Text = "Konfiguration"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As Label
    Friend WithEvents txt_Connectionstring As TextBox
    Friend WithEvents txt_Schriftkopfblock As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents txt_Aenderungsblock As TextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents cmdSave As Button
    Friend WithEvents chk_SaveTDwg As CheckBox
End Class
