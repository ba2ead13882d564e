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
        Me.BtnReadlog = New System.Windows.Forms.Button()
        Me.CommSelect = New System.Windows.Forms.ComboBox()
        Me.Txtvalues = New System.Windows.Forms.TextBox()
        Me.Btnscan = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'BtnReadlog
        '
        Me.BtnReadlog.Location = New System.Drawing.Point(10, 62)
        Me.BtnReadlog.Name = "BtnReadlog"
        Me.BtnReadlog.Size = New System.Drawing.Size(186, 34)
        Me.BtnReadlog.TabIndex = 0
        Me.BtnReadlog.Text = "Read/save log"
        Me.BtnReadlog.UseVisualStyleBackColor = True
        '
        'CommSelect
        '
        Me.CommSelect.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CommSelect.FormattingEnabled = True
        Me.CommSelect.Location = New System.Drawing.Point(10, 19)
        Me.CommSelect.Name = "CommSelect"
        Me.CommSelect.Size = New System.Drawing.Size(109, 24)
        Me.CommSelect.TabIndex = 2
        '
        'Txtvalues
        '
        Me.Txtvalues.BackColor = System.Drawing.SystemColors.ButtonHighlight
        Me.Txtvalues.Location = New System.Drawing.Point(219, 19)
        Me.Txtvalues.Multiline = True
        Me.Txtvalues.Name = "Txtvalues"
        Me.Txtvalues.ReadOnly = True
        Me.Txtvalues.Size = New System.Drawing.Size(727, 825)
        Me.Txtvalues.TabIndex = 2
        '
        'Btnscan
        '
        Me.Btnscan.Location = New System.Drawing.Point(125, 19)
        Me.Btnscan.Name = "Btnscan"
        Me.Btnscan.Size = New System.Drawing.Size(71, 24)
        Me.Btnscan.TabIndex = 3
        Me.Btnscan.Text = "Scan"
        Me.Btnscan.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(958, 867)
        Me.Controls.Add(Me.Btnscan)
        Me.Controls.Add(Me.Txtvalues)
        Me.Controls.Add(Me.CommSelect)
        Me.Controls.Add(Me.BtnReadlog)
        Me.Name = "Form1"
        Me.Text = "ObneLio Data Retrieval"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents BtnReadlog As Button
    Friend WithEvents CommSelect As ComboBox
    Friend WithEvents Txtvalues As TextBox
    Friend WithEvents Btnscan As Button
End Class
