<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.AxGIIEPad1 = New AxGIIEPADLib.AxGIIEPad()
        Me.cmbDeviceList = New System.Windows.Forms.ComboBox()
        Me.cmbDeviceNum = New System.Windows.Forms.ComboBox()
        Me.lblInfo = New System.Windows.Forms.Label()
        Me.cmdOpenDevice = New System.Windows.Forms.Button()
        Me.cmdReset = New System.Windows.Forms.Button()
        Me.cmdClear = New System.Windows.Forms.Button()
        Me.picSignature = New System.Windows.Forms.PictureBox()
        CType(Me.AxGIIEPad1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picSignature, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'AxGIIEPad1
        '
        Me.AxGIIEPad1.Enabled = True
        Me.AxGIIEPad1.Location = New System.Drawing.Point(408, 345)
        Me.AxGIIEPad1.Name = "AxGIIEPad1"
        Me.AxGIIEPad1.OcxState = CType(resources.GetObject("AxGIIEPad1.OcxState"), System.Windows.Forms.AxHost.State)
        Me.AxGIIEPad1.Size = New System.Drawing.Size(16, 15)
        Me.AxGIIEPad1.TabIndex = 0
        '
        'cmbDeviceList
        '
        Me.cmbDeviceList.FormattingEnabled = True
        Me.cmbDeviceList.Location = New System.Drawing.Point(47, 31)
        Me.cmbDeviceList.Name = "cmbDeviceList"
        Me.cmbDeviceList.Size = New System.Drawing.Size(548, 24)
        Me.cmbDeviceList.TabIndex = 1
        '
        'cmbDeviceNum
        '
        Me.cmbDeviceNum.FormattingEnabled = True
        Me.cmbDeviceNum.Location = New System.Drawing.Point(456, 78)
        Me.cmbDeviceNum.Name = "cmbDeviceNum"
        Me.cmbDeviceNum.Size = New System.Drawing.Size(139, 24)
        Me.cmbDeviceNum.TabIndex = 2
        '
        'lblInfo
        '
        Me.lblInfo.AutoSize = True
        Me.lblInfo.Location = New System.Drawing.Point(44, 81)
        Me.lblInfo.Name = "lblInfo"
        Me.lblInfo.Size = New System.Drawing.Size(55, 16)
        Me.lblInfo.TabIndex = 3
        Me.lblInfo.Text = "pad info"
        '
        'cmdOpenDevice
        '
        Me.cmdOpenDevice.Location = New System.Drawing.Point(456, 119)
        Me.cmdOpenDevice.Name = "cmdOpenDevice"
        Me.cmdOpenDevice.Size = New System.Drawing.Size(139, 23)
        Me.cmdOpenDevice.TabIndex = 4
        Me.cmdOpenDevice.Text = "Select "
        Me.cmdOpenDevice.UseVisualStyleBackColor = True
        '
        'cmdReset
        '
        Me.cmdReset.Location = New System.Drawing.Point(278, 119)
        Me.cmdReset.Name = "cmdReset"
        Me.cmdReset.Size = New System.Drawing.Size(146, 23)
        Me.cmdReset.TabIndex = 5
        Me.cmdReset.Text = "Reset"
        Me.cmdReset.UseVisualStyleBackColor = True
        '
        'cmdClear
        '
        Me.cmdClear.Location = New System.Drawing.Point(47, 119)
        Me.cmdClear.Name = "cmdClear"
        Me.cmdClear.Size = New System.Drawing.Size(83, 23)
        Me.cmdClear.TabIndex = 6
        Me.cmdClear.Text = "Clear"
        Me.cmdClear.UseVisualStyleBackColor = True
        '
        'picSignature
        '
        Me.picSignature.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.picSignature.Location = New System.Drawing.Point(47, 169)
        Me.picSignature.Name = "picSignature"
        Me.picSignature.Size = New System.Drawing.Size(239, 180)
        Me.picSignature.TabIndex = 7
        Me.picSignature.TabStop = False
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(701, 450)
        Me.Controls.Add(Me.picSignature)
        Me.Controls.Add(Me.cmdClear)
        Me.Controls.Add(Me.cmdReset)
        Me.Controls.Add(Me.cmdOpenDevice)
        Me.Controls.Add(Me.lblInfo)
        Me.Controls.Add(Me.cmbDeviceNum)
        Me.Controls.Add(Me.cmbDeviceList)
        Me.Controls.Add(Me.AxGIIEPad1)
        Me.Name = "Form1"
        Me.Text = "ePad Generic Test VB.NET"
        CType(Me.AxGIIEPad1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picSignature, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents AxGIIEPad1 As AxGIIEPADLib.AxGIIEPad
    Friend WithEvents cmbDeviceList As System.Windows.Forms.ComboBox
    Friend WithEvents cmbDeviceNum As System.Windows.Forms.ComboBox
    Friend WithEvents lblInfo As System.Windows.Forms.Label
    Friend WithEvents cmdOpenDevice As System.Windows.Forms.Button
    Friend WithEvents cmdReset As System.Windows.Forms.Button
    Friend WithEvents cmdClear As System.Windows.Forms.Button
    Friend WithEvents picSignature As System.Windows.Forms.PictureBox
End Class
