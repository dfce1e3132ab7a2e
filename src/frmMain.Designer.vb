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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.txtLeft = New System.Windows.Forms.TextBox
        Me.txtCenter = New System.Windows.Forms.TextBox
        Me.txtRight = New System.Windows.Forms.TextBox
        Me.btnBrowseLeft = New System.Windows.Forms.Button
        Me.btnBrowseCenter = New System.Windows.Forms.Button
        Me.btnBrowseRight = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.txtSRSConnect = New System.Windows.Forms.TextBox
        Me.btnUpload = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.txtSRSFolder = New System.Windows.Forms.TextBox
        Me.txtPort = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'txtLeft
        '
        Me.txtLeft.Location = New System.Drawing.Point(47, 53)
        Me.txtLeft.Name = "txtLeft"
        Me.txtLeft.Size = New System.Drawing.Size(355, 20)
        Me.txtLeft.TabIndex = 1
        '
        'txtCenter
        '
        Me.txtCenter.Location = New System.Drawing.Point(47, 118)
        Me.txtCenter.Name = "txtCenter"
        Me.txtCenter.Size = New System.Drawing.Size(355, 20)
        Me.txtCenter.TabIndex = 4
        '
        'txtRight
        '
        Me.txtRight.Location = New System.Drawing.Point(47, 184)
        Me.txtRight.Name = "txtRight"
        Me.txtRight.Size = New System.Drawing.Size(355, 20)
        Me.txtRight.TabIndex = 5
        '
        'btnBrowseLeft
        '
        Me.btnBrowseLeft.Location = New System.Drawing.Point(419, 53)
        Me.btnBrowseLeft.Name = "btnBrowseLeft"
        Me.btnBrowseLeft.Size = New System.Drawing.Size(68, 20)
        Me.btnBrowseLeft.TabIndex = 6
        Me.btnBrowseLeft.Text = "Browse"
        Me.btnBrowseLeft.UseVisualStyleBackColor = True
        '
        'btnBrowseCenter
        '
        Me.btnBrowseCenter.Location = New System.Drawing.Point(419, 118)
        Me.btnBrowseCenter.Name = "btnBrowseCenter"
        Me.btnBrowseCenter.Size = New System.Drawing.Size(68, 20)
        Me.btnBrowseCenter.TabIndex = 7
        Me.btnBrowseCenter.Text = "Browse"
        Me.btnBrowseCenter.UseVisualStyleBackColor = True
        '
        'btnBrowseRight
        '
        Me.btnBrowseRight.Location = New System.Drawing.Point(419, 184)
        Me.btnBrowseRight.Name = "btnBrowseRight"
        Me.btnBrowseRight.Size = New System.Drawing.Size(68, 20)
        Me.btnBrowseRight.TabIndex = 8
        Me.btnBrowseRight.Text = "Browse"
        Me.btnBrowseRight.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(22, 251)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(108, 13)
        Me.Label1.TabIndex = 9
        Me.Label1.Text = "SSRS Site to update:"
        '
        'txtSRSConnect
        '
        Me.txtSRSConnect.Location = New System.Drawing.Point(85, 297)
        Me.txtSRSConnect.Name = "txtSRSConnect"
        Me.txtSRSConnect.Size = New System.Drawing.Size(440, 20)
        Me.txtSRSConnect.TabIndex = 10
        '
        'btnUpload
        '
        Me.btnUpload.Location = New System.Drawing.Point(507, 440)
        Me.btnUpload.Name = "btnUpload"
        Me.btnUpload.Size = New System.Drawing.Size(82, 21)
        Me.btnUpload.TabIndex = 11
        Me.btnUpload.Text = "Upload"
        Me.btnUpload.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(419, 440)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(82, 21)
        Me.btnCancel.TabIndex = 12
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'txtSRSFolder
        '
        Me.txtSRSFolder.Location = New System.Drawing.Point(85, 344)
        Me.txtSRSFolder.Name = "txtSRSFolder"
        Me.txtSRSFolder.Size = New System.Drawing.Size(440, 20)
        Me.txtSRSFolder.TabIndex = 13
        '
        'txtPort
        '
        Me.txtPort.Location = New System.Drawing.Point(85, 394)
        Me.txtPort.Name = "txtPort"
        Me.txtPort.Size = New System.Drawing.Size(128, 20)
        Me.txtPort.TabIndex = 14
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(82, 281)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(130, 13)
        Me.Label2.TabIndex = 15
        Me.Label2.Text = "Reporting Services String:"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(82, 328)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(74, 13)
        Me.Label3.TabIndex = 16
        Me.Label3.Text = "Report Folder:"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(82, 378)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(53, 13)
        Me.Label4.TabIndex = 17
        Me.Label4.Text = "SQL Port:"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(22, 22)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(93, 13)
        Me.Label5.TabIndex = 18
        Me.Label5.Text = "Update Left Logo:"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(22, 91)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(106, 13)
        Me.Label6.TabIndex = 19
        Me.Label6.Text = "Update Center Logo:"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(22, 158)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(100, 13)
        Me.Label7.TabIndex = 20
        Me.Label7.Text = "Update Right Logo:"
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(613, 473)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txtPort)
        Me.Controls.Add(Me.txtSRSFolder)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnUpload)
        Me.Controls.Add(Me.txtSRSConnect)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnBrowseRight)
        Me.Controls.Add(Me.btnBrowseCenter)
        Me.Controls.Add(Me.btnBrowseLeft)
        Me.Controls.Add(Me.txtRight)
        Me.Controls.Add(Me.txtCenter)
        Me.Controls.Add(Me.txtLeft)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Ralrato's Logo Changer"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtLeft As System.Windows.Forms.TextBox
    Friend WithEvents txtCenter As System.Windows.Forms.TextBox
    Friend WithEvents txtRight As System.Windows.Forms.TextBox
    Friend WithEvents btnBrowseLeft As System.Windows.Forms.Button
    Friend WithEvents btnBrowseCenter As System.Windows.Forms.Button
    Friend WithEvents btnBrowseRight As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtSRSConnect As System.Windows.Forms.TextBox
    Friend WithEvents btnUpload As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents txtSRSFolder As System.Windows.Forms.TextBox
    Friend WithEvents txtPort As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label

End Class
