<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class DialogForm
    Inherits System.Windows.Forms.Form

    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents ToolStripButtonInfo As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButtonPartInfo As System.Windows.Forms.ToolStripButton
    Friend WithEvents RichTextBox1 As System.Windows.Forms.RichTextBox
    Friend WithEvents ButtonExec As System.Windows.Forms.Button
    Friend WithEvents ButtonCancel As System.Windows.Forms.Button

    Private Sub InitializeComponent()
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip()
        Me.ToolStripButtonInfo = New System.Windows.Forms.ToolStripButton("System")
        Me.ToolStripButtonPartInfo = New System.Windows.Forms.ToolStripButton("Part Info")
        Me.RichTextBox1 = New System.Windows.Forms.RichTextBox()
        Me.ButtonExec = New System.Windows.Forms.Button()
        Me.ButtonCancel = New System.Windows.Forms.Button()
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripButtonInfo, Me.ToolStripButtonPartInfo})
        Me.RichTextBox1.SetBounds(8, 32, 368, 200)
        Me.RichTextBox1.ReadOnly = True
        Me.ButtonExec.SetBounds(220, 240, 75, 23)
        Me.ButtonExec.Text = "OK"
        Me.ButtonCancel.SetBounds(301, 240, 75, 23)
        Me.ButtonCancel.Text = "Cancel"
        Me.ClientSize = New System.Drawing.Size(384, 272)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.ToolStrip1, Me.RichTextBox1, Me.ButtonExec, Me.ButtonCancel})
        Me.Name = "DialogForm"
        Me.Text = "Property Publisher"
    End Sub
End Class
