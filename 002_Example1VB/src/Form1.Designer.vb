Partial Class Form1
    Friend WithEvents OpenClose As System.Windows.Forms.Button
    Friend WithEvents PutString As System.Windows.Forms.Button

    ' Component overrides Dispose to clean up the component list.  
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

#Region " Windows Form Designer generated code "

    ' Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Windows Form Designer
    ' It can be modified using the Windows Form Designer.
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(Form1))
        Me.OpenClose = New System.Windows.Forms.Button()
        Me.PutString = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'OpenClose
        '
        Me.OpenClose.Location = New System.Drawing.Point(56, 32)
        Me.OpenClose.Name = "OpenClose"
        Me.OpenClose.Size = New System.Drawing.Size(136, 32)
        Me.OpenClose.TabIndex = 0
        Me.OpenClose.TabStop = False
        Me.OpenClose.Tag = ""
        Me.OpenClose.Text = "&OpenPort"
        '
        'PutString
        '
        Me.PutString.Location = New System.Drawing.Point(56, 80)
        Me.PutString.Name = "PutString"
        Me.PutString.Size = New System.Drawing.Size(136, 32)
        Me.PutString.TabIndex = 1
        Me.PutString.Text = "&PutString"
        '
        'Form1
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(264, 246)
        Me.Controls.Add(Me.PutString)
        Me.Controls.Add(Me.OpenClose)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "Form1"
        Me.Text = "Example1VB"
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class
