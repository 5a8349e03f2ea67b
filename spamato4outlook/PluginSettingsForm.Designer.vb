Imports System.ComponentModel

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class PluginSettingsForm
     Inherits System.Windows.Forms.Form

    Dim components As System.ComponentModel.IContainer


    Friend WithEvents Label1 As System.Windows.Forms.Label
#Region "Windows Form Designer generated code "

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(PluginSettingsForm))
        Me.Label1 = New System.Windows.Forms.Label
        Me.OKButton = New System.Windows.Forms.Button
        Me.MyCancelButton = New System.Windows.Forms.Button
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.FolderListBox = New System.Windows.Forms.ListBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.AddFolderButton = New System.Windows.Forms.Button
        Me.RemoveFolderButton = New System.Windows.Forms.Button
        Me.VersionLabel = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.systembrowser_radio = New System.Windows.Forms.RadioButton
        Me.internalbrowser_button = New System.Windows.Forms.RadioButton
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.White
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(16, 24)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(100, 16)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Plugin Settings"
        '
        'OKButton
        '
        Me.OKButton.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.OKButton.Location = New System.Drawing.Point(328, 264)
        Me.OKButton.Name = "OKButton"
        Me.OKButton.TabIndex = 6
        Me.OKButton.Text = "OK"
        '
        'MyCancelButton
        '
        Me.MyCancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.MyCancelButton.Location = New System.Drawing.Point(408, 264)
        Me.MyCancelButton.Name = "MyCancelButton"
        Me.MyCancelButton.TabIndex = 7
        Me.MyCancelButton.Text = "Cancel"
        '
        'GroupBox1
        '
        Me.GroupBox1.Location = New System.Drawing.Point(0, 248)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(496, 8)
        Me.GroupBox1.TabIndex = 9
        Me.GroupBox1.TabStop = False
        '
        'PictureBox1
        '
        Me.PictureBox1.Dock = System.Windows.Forms.DockStyle.Top
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(0, 0)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(496, 64)
        Me.PictureBox1.TabIndex = 8
        Me.PictureBox1.TabStop = False
        '
        'ToolTip1
        '
        Me.ToolTip1.AutoPopDelay = 15000
        Me.ToolTip1.InitialDelay = 500
        Me.ToolTip1.ReshowDelay = 100
        '
        'FolderListBox
        '
        Me.FolderListBox.Location = New System.Drawing.Point(40, 96)
        Me.FolderListBox.Name = "FolderListBox"
        Me.FolderListBox.SelectionMode = System.Windows.Forms.SelectionMode.MultiSimple
        Me.FolderListBox.Size = New System.Drawing.Size(352, 69)
        Me.FolderListBox.TabIndex = 10
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(16, 72)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(368, 16)
        Me.Label2.TabIndex = 11
        Me.Label2.Text = "Check the following Folders for Spam when mail arrives:"
        '
        'AddFolderButton
        '
        Me.AddFolderButton.Location = New System.Drawing.Point(408, 104)
        Me.AddFolderButton.Name = "AddFolderButton"
        Me.AddFolderButton.TabIndex = 12
        Me.AddFolderButton.Text = "Add..."
        '
        'RemoveFolderButton
        '
        Me.RemoveFolderButton.Location = New System.Drawing.Point(408, 136)
        Me.RemoveFolderButton.Name = "RemoveFolderButton"
        Me.RemoveFolderButton.TabIndex = 13
        Me.RemoveFolderButton.Text = "Remove..."
        '
        'VersionLabel
        '
        Me.VersionLabel.BackColor = System.Drawing.Color.White
        Me.VersionLabel.Location = New System.Drawing.Point(152, 8)
        Me.VersionLabel.Name = "VersionLabel"
        Me.VersionLabel.Size = New System.Drawing.Size(272, 16)
        Me.VersionLabel.TabIndex = 14
        Me.VersionLabel.Text = "Version "
        Me.VersionLabel.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(16, 176)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(376, 16)
        Me.Label3.TabIndex = 15
        Me.Label3.Text = "Use the following Browser to change Filter Settings:"
        '
        'systembrowser_radio
        '
        Me.systembrowser_radio.Location = New System.Drawing.Point(40, 200)
        Me.systembrowser_radio.Name = "systembrowser_radio"
        Me.systembrowser_radio.Size = New System.Drawing.Size(272, 16)
        Me.systembrowser_radio.TabIndex = 16
        Me.systembrowser_radio.Text = "My Default Web-Browser"
        '
        'internalbrowser_button
        '
        Me.internalbrowser_button.Location = New System.Drawing.Point(40, 224)
        Me.internalbrowser_button.Name = "internalbrowser_button"
        Me.internalbrowser_button.Size = New System.Drawing.Size(272, 16)
        Me.internalbrowser_button.TabIndex = 17
        Me.internalbrowser_button.Text = "The Internal Browser"
        '
        'PluginSettingsForm
        '
        Me.AcceptButton = Me.OKButton
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.MyCancelButton
        Me.ClientSize = New System.Drawing.Size(496, 296)
        Me.Controls.Add(Me.internalbrowser_button)
        Me.Controls.Add(Me.systembrowser_radio)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.VersionLabel)
        Me.Controls.Add(Me.RemoveFolderButton)
        Me.Controls.Add(Me.AddFolderButton)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.FolderListBox)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.MyCancelButton)
        Me.Controls.Add(Me.OKButton)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "PluginSettingsForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Plugin Settings"
        Me.ResumeLayout(False)

    End Sub
#End Region

    Friend WithEvents OKButton As System.Windows.Forms.Button
    Friend WithEvents MyCancelButton As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents FolderListBox As System.Windows.Forms.ListBox
    Friend WithEvents AddFolderButton As System.Windows.Forms.Button
    Friend WithEvents RemoveFolderButton As System.Windows.Forms.Button
    Friend WithEvents VersionLabel As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents systembrowser_radio As System.Windows.Forms.RadioButton
    Friend WithEvents internalbrowser_button As System.Windows.Forms.RadioButton
End Class
