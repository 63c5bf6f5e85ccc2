<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.ListBox7 = New System.Windows.Forms.ListBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lati_nad = New System.Windows.Forms.NumericUpDown()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.alti_nad = New System.Windows.Forms.NumericUpDown()
        Me.Button1 = New System.Windows.Forms.Button()
        CType(Me.lati_nad, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.alti_nad, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(88, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Weather stations"
        '
        'ListBox7
        '
        Me.ListBox7.FormattingEnabled = True
        Me.ListBox7.Location = New System.Drawing.Point(12, 28)
        Me.ListBox7.Name = "ListBox7"
        Me.ListBox7.Size = New System.Drawing.Size(240, 160)
        Me.ListBox7.TabIndex = 1
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(270, 28)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(95, 13)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Latitude (degrees)"
        '
        'lati_nad
        '
        Me.lati_nad.DecimalPlaces = 2
        Me.lati_nad.Increment = New Decimal(New Integer() {1, 0, 0, 65536})
        Me.lati_nad.Location = New System.Drawing.Point(270, 46)
        Me.lati_nad.Maximum = New Decimal(New Integer() {90, 0, 0, 0})
        Me.lati_nad.Minimum = New Decimal(New Integer() {90, 0, 0, -2147483648})
        Me.lati_nad.Name = "lati_nad"
        Me.lati_nad.Size = New System.Drawing.Size(120, 20)
        Me.lati_nad.TabIndex = 3
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(270, 78)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(62, 13)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "Altitude (m)"
        '
        'alti_nad
        '
        Me.alti_nad.Location = New System.Drawing.Point(270, 96)
        Me.alti_nad.Maximum = New Decimal(New Integer() {9000, 0, 0, 0})
        Me.alti_nad.Minimum = New Decimal(New Integer() {500, 0, 0, -2147483648})
        Me.alti_nad.Name = "alti_nad"
        Me.alti_nad.Size = New System.Drawing.Size(120, 20)
        Me.alti_nad.TabIndex = 5
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(270, 150)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(120, 38)
        Me.Button1.TabIndex = 6
        Me.Button1.Text = "Analyze weather"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(410, 204)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.alti_nad)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.lati_nad)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.ListBox7)
        Me.Controls.Add(Me.Label1)
        Me.Name = "Form1"
        Me.Text = "olivecanw - weather analysis"
        CType(Me.lati_nad, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.alti_nad, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents ListBox7 As System.Windows.Forms.ListBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents lati_nad As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents alti_nad As System.Windows.Forms.NumericUpDown
    Friend WithEvents Button1 As System.Windows.Forms.Button
End Class
