#Region " >>> Imports "
Imports System.ComponentModel
Imports VALRETIATool

#End Region

Partial Public Class DialogForm
    Public Sub New()
        MyBase.New()

        '
        ' The Me.InitializeComponent call is required for Windows Forms designer support.
        '
        Me.InitializeComponent()
    End Sub

    Private Sub ToolStripButtonInfo_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ToolStripButtonInfo.Click
        FillText("system")
    End Sub

    Private Sub ToolStripButtonPartInfo_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ToolStripButtonPartInfo.Click
        FillText("part info")
    End Sub

    Private Sub FillText(ByVal Key As String)
        ' Display data in RichTextBox
        RichTextBox1.Clear()
        ' The box is cleared first so that repeated clicks replace the text instead of adding to
        ' it.
        RichTextBox1.AppendText(VALRETIA.SETool.PropPublisher.PropertyPublisherTool.GetInfo(Key))
    End Sub

    ''' <summary>
    ''' Cancel und Form werden nicht weiter geleitet. 
    ''' </summary>
    Private Sub DialogForm_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' Closing by the user or the owner form is cancelled, so the form stays alive and the
        ' CancelClick subscriber decides what happens next. Other close reasons, such as Windows
        ' shutdown, are not cancelled.
        If (e.CloseReason = CloseReason.FormOwnerClosing) Or _
           (e.CloseReason = CloseReason.UserClosing) Then
            ' Sender zeigt immer das Formobjekt, also immer ÜBEL!
            e.Cancel = True
            ' Unlike the button handlers, this passes the form's Name as a String, so CancelObject
            ' can be either a String or a Button.
            RaiseEvent CancelClick(CObj(Me.Name))
        End If
    End Sub

    Private Sub ButtonCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonCancel.Click
        ' Sender zeigt immer das Formobjekt, also immer ÜBEL!
        RaiseEvent CancelClick(CType(sender, System.Windows.Forms.Button))
    End Sub

    Private Sub ButtonExec_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonExec.Click
        ' Sender zeigt immer das Formobjekt, also immer ÜBEL!
        RaiseEvent ExecClick(CType(sender, System.Windows.Forms.Button))
    End Sub

    ''' <summary>
    ''' The argument is typed Object because it carries either a Button or the form name.
    ''' </summary>
    Public Event CancelClick(ByVal CancelObject As Object)
    Public Event ExecClick(ByVal ExecObject As Object)
End Class
