<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Adapt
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
        Me.ReadArchs = New System.Windows.Forms.Button()
        Me.DebugBox = New System.Windows.Forms.ListBox()
        Me.CopyButton = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.ViaSOA = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.JulyAlgo = New System.Windows.Forms.Button()
        Me.NewAlgo = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'ReadArchs
        '
        Me.ReadArchs.Location = New System.Drawing.Point(119, 12)
        Me.ReadArchs.Name = "ReadArchs"
        Me.ReadArchs.Size = New System.Drawing.Size(86, 31)
        Me.ReadArchs.TabIndex = 0
        Me.ReadArchs.Text = "From TXT File"
        Me.ReadArchs.UseVisualStyleBackColor = True
        '
        'DebugBox
        '
        Me.DebugBox.FormattingEnabled = True
        Me.DebugBox.HorizontalScrollbar = True
        Me.DebugBox.Location = New System.Drawing.Point(12, 98)
        Me.DebugBox.Name = "DebugBox"
        Me.DebugBox.Size = New System.Drawing.Size(510, 199)
        Me.DebugBox.TabIndex = 1
        '
        'CopyButton
        '
        Me.CopyButton.Location = New System.Drawing.Point(405, 55)
        Me.CopyButton.Name = "CopyButton"
        Me.CopyButton.Size = New System.Drawing.Size(117, 30)
        Me.CopyButton.TabIndex = 2
        Me.CopyButton.Text = "Copy Output"
        Me.CopyButton.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 21)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(96, 13)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Input Engine Data:"
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(211, 12)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(83, 30)
        Me.Button1.TabIndex = 4
        Me.Button1.Text = "From XML File"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'ViaSOA
        '
        Me.ViaSOA.Location = New System.Drawing.Point(301, 13)
        Me.ViaSOA.Name = "ViaSOA"
        Me.ViaSOA.Size = New System.Drawing.Size(81, 29)
        Me.ViaSOA.TabIndex = 5
        Me.ViaSOA.Text = "Via SOA"
        Me.ViaSOA.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 64)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(74, 13)
        Me.Label2.TabIndex = 7
        Me.Label2.Text = "Output Metric:"
        '
        'JulyAlgo
        '
        Me.JulyAlgo.Location = New System.Drawing.Point(119, 55)
        Me.JulyAlgo.Name = "JulyAlgo"
        Me.JulyAlgo.Size = New System.Drawing.Size(86, 31)
        Me.JulyAlgo.TabIndex = 8
        Me.JulyAlgo.Text = "Prev Algo"
        Me.JulyAlgo.UseVisualStyleBackColor = True
        '
        'NewAlgo
        '
        Me.NewAlgo.Location = New System.Drawing.Point(211, 55)
        Me.NewAlgo.Name = "NewAlgo"
        Me.NewAlgo.Size = New System.Drawing.Size(86, 31)
        Me.NewAlgo.TabIndex = 9
        Me.NewAlgo.Text = "New Algo"
        Me.NewAlgo.UseVisualStyleBackColor = True
        '
        'Adapt
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(534, 310)
        Me.Controls.Add(Me.NewAlgo)
        Me.Controls.Add(Me.JulyAlgo)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.ViaSOA)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.CopyButton)
        Me.Controls.Add(Me.DebugBox)
        Me.Controls.Add(Me.ReadArchs)
        Me.Name = "Adapt"
        Me.Text = "META II Adaptibility Metric    - VELLARIX"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ReadArchs As System.Windows.Forms.Button
    Friend WithEvents DebugBox As System.Windows.Forms.ListBox
    Friend WithEvents CopyButton As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents ViaSOA As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents JulyAlgo As System.Windows.Forms.Button
    Friend WithEvents NewAlgo As System.Windows.Forms.Button

End Class
