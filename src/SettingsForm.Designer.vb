Partial Class SettingsForm

#Region " Windows フォーム デザイナで生成されたコード "

    Private Sub InitializeComponent()
        CType(Me.DisplayPicture, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'frmSetting
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.ClientSize = New System.Drawing.Size(284, 262)
        Me.Name = "frmSetting"
        CType(Me.DisplayPicture, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

#End Region
End Class
