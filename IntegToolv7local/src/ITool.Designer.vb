<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ITool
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
        Me.Button1 = New System.Windows.Forms.Button
        Me.CompList = New System.Windows.Forms.ListBox
        Me.Button2 = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(21, 98)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(119, 60)
        Me.Button1.TabIndex = 0
        Me.Button1.Text = "Execute"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'CompList
        '
        Me.CompList.FormattingEnabled = True
        Me.CompList.Location = New System.Drawing.Point(157, 18)
        Me.CompList.Name = "CompList"
        Me.CompList.Size = New System.Drawing.Size(386, 459)
        Me.CompList.TabIndex = 1
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(21, 18)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(119, 60)
        Me.Button2.TabIndex = 2
        Me.Button2.Text = "LoadJobFile"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'ITool
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(559, 491)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.CompList)
        Me.Controls.Add(Me.Button1)
        Me.Name = "ITool"
        Me.Text = "META II Integrated Tool"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents CompList As System.Windows.Forms.ListBox
    Friend WithEvents Button2 As System.Windows.Forms.Button

End Class
