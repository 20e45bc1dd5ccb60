<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SipAxControl
    Inherits System.Windows.Forms.UserControl

    'UserControl は、コンポーネント一覧をクリーンアップするために dispose をオーバーライドします。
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

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SipAxControl))
        Me.CbSpeakerDevice = New System.Windows.Forms.ComboBox()
        Me.CbMicrophoneDevice = New System.Windows.Forms.ComboBox()
        Me.LbCodecs = New System.Windows.Forms.ListBox()
        Me.AxSIPClientCtl = New AxSIPActiveXLib.AxSIPClientCtl()
        CType(Me.AxSIPClientCtl, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'CbSpeakerDevice
        '
        Me.CbSpeakerDevice.FormattingEnabled = True
        Me.CbSpeakerDevice.Location = New System.Drawing.Point(13, 227)
        Me.CbSpeakerDevice.Name = "CbSpeakerDevice"
        Me.CbSpeakerDevice.Size = New System.Drawing.Size(121, 20)
        Me.CbSpeakerDevice.TabIndex = 1
        '
        'CbMicrophoneDevice
        '
        Me.CbMicrophoneDevice.FormattingEnabled = True
        Me.CbMicrophoneDevice.Location = New System.Drawing.Point(13, 201)
        Me.CbMicrophoneDevice.Name = "CbMicrophoneDevice"
        Me.CbMicrophoneDevice.Size = New System.Drawing.Size(121, 20)
        Me.CbMicrophoneDevice.TabIndex = 2
        '
        'LbCodecs
        '
        Me.LbCodecs.FormattingEnabled = True
        Me.LbCodecs.ItemHeight = 12
        Me.LbCodecs.Location = New System.Drawing.Point(14, 253)
        Me.LbCodecs.Name = "LbCodecs"
        Me.LbCodecs.Size = New System.Drawing.Size(120, 88)
        Me.LbCodecs.TabIndex = 3
        '
        'AxSIPClientCtl
        '
        Me.AxSIPClientCtl.Enabled = True
        Me.AxSIPClientCtl.Location = New System.Drawing.Point(3, 3)
        Me.AxSIPClientCtl.Name = "AxSIPClientCtl"
        Me.AxSIPClientCtl.OcxState = CType(resources.GetObject("AxSIPClientCtl.OcxState"), System.Windows.Forms.AxHost.State)
        Me.AxSIPClientCtl.Size = New System.Drawing.Size(192, 192)
        Me.AxSIPClientCtl.TabIndex = 0
        '
        'SipAxControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.LbCodecs)
        Me.Controls.Add(Me.CbMicrophoneDevice)
        Me.Controls.Add(Me.CbSpeakerDevice)
        Me.Controls.Add(Me.AxSIPClientCtl)
        Me.Name = "SipAxControl"
        Me.Size = New System.Drawing.Size(359, 394)
        CType(Me.AxSIPClientCtl, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents AxSIPClientCtl As AxSIPActiveXLib.AxSIPClientCtl
    Friend WithEvents CbSpeakerDevice As System.Windows.Forms.ComboBox
    Friend WithEvents CbMicrophoneDevice As System.Windows.Forms.ComboBox
    Friend WithEvents LbCodecs As System.Windows.Forms.ListBox

End Class
