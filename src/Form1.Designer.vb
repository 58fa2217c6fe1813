Partial Class Form1
    Inherits System.Windows.Forms.Form

    Friend WithEvents ButtonBlob As System.Windows.Forms.Button
    Friend WithEvents UseGenericMode As System.Windows.Forms.CheckBox
    Friend WithEvents dataTree As System.Windows.Forms.TreeView
    Friend WithEvents ButtonLoad As System.Windows.Forms.Button

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Windows Form Designer generated code
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ButtonBlob = New System.Windows.Forms.Button
        Me.UseGenericMode = New System.Windows.Forms.CheckBox
        Me.ButtonLoad = New System.Windows.Forms.Button
        Me.dataTree = New System.Windows.Forms.TreeView
        Me.SuspendLayout()
        '
        'ButtonBlob
        '
        Me.ButtonBlob.Location = New System.Drawing.Point(327, 7)
        Me.ButtonBlob.Name = "ButtonBlob"
        Me.ButtonBlob.Size = New System.Drawing.Size(96, 24)
        Me.ButtonBlob.TabIndex = 7
        Me.ButtonBlob.Text = "From BLOB..."
        '
        'UseGenericMode
        '
        Me.UseGenericMode.Location = New System.Drawing.Point(15, 15)
        Me.UseGenericMode.Name = "UseGenericMode"
        Me.UseGenericMode.Size = New System.Drawing.Size(232, 16)
        Me.UseGenericMode.TabIndex = 6
        Me.UseGenericMode.Text = "Show information in a generic way "
        '
        'ButtonLoad
        '
        Me.ButtonLoad.Location = New System.Drawing.Point(431, 7)
        Me.ButtonLoad.Name = "ButtonLoad"
        Me.ButtonLoad.Size = New System.Drawing.Size(96, 24)
        Me.ButtonLoad.TabIndex = 5
        Me.ButtonLoad.Text = "Load..."
        '
        'dataTree
        '
        Me.dataTree.FullRowSelect = True
        Me.dataTree.HotTracking = True
        Me.dataTree.ImageIndex = -1
        Me.dataTree.Location = New System.Drawing.Point(7, 39)
        Me.dataTree.Name = "dataTree"
        Me.dataTree.SelectedImageIndex = -1
        Me.dataTree.Size = New System.Drawing.Size(520, 224)
        Me.dataTree.TabIndex = 4
        '
        'Form1
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(534, 271)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.ButtonBlob, Me.UseGenericMode, Me.ButtonLoad, Me.dataTree})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "Form1"
        Me.Text = "Employees Tree"
        Me.ResumeLayout(False)

    End Sub

End Class
