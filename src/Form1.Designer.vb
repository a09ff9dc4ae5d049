<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    Private Sub InitializeComponent()
        Me.OpenButton = New Button()
        Me.CloseButton = New Button()
        Me.StatusLabel = New Label()
        Me.CommandTextBox = New TextBox()
        Me.SendButton = New Button()
        Me.BinaryCheckBox = New CheckBox()
        Me.DownloadCheckBox = New CheckBox()
        Me.ResponseTextBox = New TextBox()
        Me.SuspendLayout()
        Me.OpenButton.Location = New Point(12, 12)
        Me.OpenButton.Text = "Open"
        Me.CloseButton.Location = New Point(93, 12)
        Me.CloseButton.Text = "Close"
        Me.StatusLabel.Location = New Point(174, 17)
        Me.StatusLabel.Size = New Size(200, 18)
        Me.CommandTextBox.Location = New Point(12, 43)
        Me.CommandTextBox.Size = New Size(280, 20)
        Me.SendButton.Location = New Point(298, 41)
        Me.SendButton.Text = "Send"
        Me.BinaryCheckBox.Location = New Point(12, 70)
        Me.BinaryCheckBox.Text = "Binary"
        Me.DownloadCheckBox.Location = New Point(120, 70)
        Me.DownloadCheckBox.Text = "Download"
        Me.ResponseTextBox.Location = New Point(12, 100)
        Me.ResponseTextBox.Multiline = True
        Me.ResponseTextBox.ReadOnly = True
        Me.ResponseTextBox.Size = New Size(361, 120)
        Me.ClientSize = New Size(385, 232)
        Me.Controls.AddRange(New Control() {Me.OpenButton, Me.CloseButton, Me.StatusLabel, _
            Me.CommandTextBox, Me.SendButton, Me.BinaryCheckBox, Me.DownloadCheckBox, Me.ResponseTextBox})
        Me.Text = "C700ftcd"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Friend WithEvents OpenButton As Button
    Friend WithEvents CloseButton As Button
    Friend WithEvents StatusLabel As Label
    Friend WithEvents CommandTextBox As TextBox
    Friend WithEvents SendButton As Button
    Friend WithEvents BinaryCheckBox As CheckBox
    Friend WithEvents DownloadCheckBox As CheckBox
    Friend WithEvents ResponseTextBox As TextBox
End Class
