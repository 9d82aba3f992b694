Option Strict On 
Option Explicit On

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GridControl
    Inherits System.Windows.Forms.UserControl

    'UserControl はコンポーネント一覧をクリーンアップするために dispose をオーバーライドします。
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
        Me.DispBox = New System.Windows.Forms.PictureBox()
        Me.ScrollBar = New System.Windows.Forms.PictureBox()
        CType(Me.DispBox, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ScrollBar, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'DispBox
        '
        Me.DispBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DispBox.Location = New System.Drawing.Point(0, 0)
        Me.DispBox.Name = "Disp"
        Me.DispBox.Size = New System.Drawing.Size(150, 150)
        Me.DispBox.TabIndex = 0
        Me.DispBox.TabStop = False
        '
        'ScrollBar
        '
        Me.ScrollBar.Location = New System.Drawing.Point(122, 33)
        Me.ScrollBar.Name = "ScrollBar"
        Me.ScrollBar.Size = New System.Drawing.Size(12, 88)
        Me.ScrollBar.TabIndex = 1
        Me.ScrollBar.TabStop = False
        '
        'ucGraphicalGrid
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.ScrollBar)
        Me.Controls.Add(Me.DispBox)
        Me.Name = "ucGraphicalGrid"
        CType(Me.DispBox, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ScrollBar, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents DispBox As System.Windows.Forms.PictureBox
    Friend WithEvents ScrollBar As System.Windows.Forms.PictureBox

End Class
