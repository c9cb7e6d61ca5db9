Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports VALRETIATool.VALRETIAToolInterfaces1

' The tool keeps its session in shared members, as one tool in one host does: one test at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Joins the Property Publisher as the host add-in does: loaded from the install folder's Tools/
''' through its interfaces and initialized with a Solid Edge stand-in session and a global folder
''' holding AdvProp.xml; it works on copies of the example host's documents. A message box the
''' tool shows is read and answered with the button named in Answer.
''' </summary>
Friend Class ToolSession
    Implements IDisposable

    Public Shared ReadOnly Root As String = FindRoot()
    Public ReadOnly Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "advprop-" & Guid.NewGuid().ToString("N"))).FullName
    Public ReadOnly Messages As New List(Of String)
    Public ReadOnly App As New SolidEdgeFramework_VALRETIA.Application()
    Public Answer As String = "OK"
    Public Prefs As String = Path.Combine(Root, "install", "GlobalPrefs", "AdvProp.xml")
    ''' <summary>What the user does in the property dialog, a step each time it waits; with none left, Cancel.</summary>
    Public ReadOnly DialogSteps As New Queue(Of Action(Of Form))
    Public Info As IPBUToolInfo
    Public Tool As IPBUTool
    Private WithEvents AnswerTimer As New Timer With {.Interval = 50}
    Private stepRunning As Boolean

    Private Shared Function FindRoot() As String
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        While Not File.Exists(Path.Combine(dir, "Directory.Build.props"))
            dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Return dir
    End Function

    ''' <summary>
    ''' Starts the tool. Settings "Section/Option=value" (a list: its elements) change Prefs, the
    ''' shipped AdvProp.xml unless the test names another; Nothing leaves the global folder without it.
    ''' </summary>
    Public Function Initialize(ParamArray settings() As String) As Boolean
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Folder)
        For Each file As String In Directory.GetFiles(Path.Combine(Root, "examples", "ToolHost", "Documents"))
            IO.File.Copy(file, Path.Combine(Folder, Path.GetFileName(file)))
        Next
        If settings IsNot Nothing Then
            Dim prefs As XDocument = XDocument.Load(Me.Prefs)
            For Each setting As String In settings
                Dim parts As String() = setting.Split({"/"c, "="c}, 3)
                Dim isList As Boolean = parts(2).StartsWith("<")
                prefs.Root.Element(parts(0)).SetElementValue(parts(1), If(isList, "", parts(2)))
                If isList Then prefs.Root.Element(parts(0)).Element(parts(1)).Add(XElement.Parse("<l>" & parts(2) & "</l>").Elements())
            Next
            prefs.Save(Path.Combine(Folder, "AdvProp.xml"))
        End If
        Dim asm As Assembly = Assembly.LoadFrom(Path.Combine(Root, "install", "Tools", "VALRETIASEToolPropPublisher.dll"))
        Info = CType(Activator.CreateInstance(asm.GetTypes().First(Function(t) GetType(IPBUToolInfo).IsAssignableFrom(t))), IPBUToolInfo)
        Tool = CType(Activator.CreateInstance(asm.GetTypes().First(Function(t) GetType(IPBUTool).IsAssignableFrom(t))), IPBUTool)
        Info.SetLanguage("en-US")
        Return Answering(Function() Tool.InitializeToolEx("en-US", App, Folder))
    End Function

    Public Function Open(name As String) As Object
        Return Answering(Function() App.Documents.Open(Path.Combine(Folder, name)))
    End Function

    ''' <summary>Runs an action with the message boxes answered.</summary>
    Public Function Answering(Of T)(action As Func(Of T)) As T
        AnswerTimer.Start()
        Try
            Return action()
        Finally
            AnswerTimer.Stop()
        End Try
    End Function

    Public Sub Run(action As Action)
        Answering(Function()
                      action()
                      Return True
                  End Function)
    End Sub

    ''' <summary>A custom property of the document as text, Nothing when it is missing.</summary>
    Public Shared Function Prop(doc As Object, name As String) As String
        Dim p As Object = doc.Properties.Item("Custom").Item(name)
        Return If(p Is Nothing, Nothing, Convert.ToString(p.Value, Globalization.CultureInfo.InvariantCulture))
    End Function

    ''' <summary>Reads an open message box (Mono keeps its text in msgbox_text) and presses the Answer button.</summary>
    Private Sub AnswerTimer_Tick(sender As Object, e As EventArgs) Handles AnswerTimer.Tick
        For Each form As Form In Windows.Forms.Application.OpenForms.Cast(Of Form).ToList()
            Dim textField As FieldInfo = form.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
            If textField IsNot Nothing Then
                Messages.Add(CStr(textField.GetValue(form)))
                form.Controls.OfType(Of Button).First(Function(b) b.Text.Replace("&", "") = Answer).PerformClick()
                Return
            End If
        Next
        Dim dialog As Form = Windows.Forms.Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Name = "PropDialog" AndAlso f.Visible)
        If dialog Is Nothing OrElse stepRunning Then Return
        stepRunning = True
        Dim userStep As Action(Of Form) = If(DialogSteps.Count > 0, DialogSteps.Dequeue(), Sub(d) Click(d, "BtnCancel"))
        ' Outside the tick, so that the timer answers the message boxes the step brings up.
        dialog.BeginInvoke(Sub()
                               Try
                                   userStep(dialog)
                               Catch ex As Exception
                                   Messages.Add(ex.ToString())
                                   dialog.Close()
                               Finally
                                   stepRunning = False
                               End Try
                           End Sub)
    End Sub

    Public Shared Sub Click(dialog As Form, button As String)
        CType(dialog.Controls.Find(button, True)(0), Button).PerformClick()
    End Sub

    ''' <summary>The dialog's input controls, one a field.</summary>
    Public Shared Function Fields(dialog As Form) As Control()
        Dim table As TableLayoutPanel = CType(dialog.Controls.Find("InnerTableLayout", True)(0), TableLayoutPanel)
        Return Enumerable.Range(0, table.RowCount - 1).Select(Function(row) table.GetControlFromPosition(1, row)).ToArray()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Tool IsNot Nothing Then Tool.TerminateTool()
        AnswerTimer.Dispose()
        For Each file As String In Directory.GetFiles(Folder)
            IO.File.SetAttributes(file, FileAttributes.Normal)
        Next
        Directory.Delete(Folder, True)
    End Sub
End Class
