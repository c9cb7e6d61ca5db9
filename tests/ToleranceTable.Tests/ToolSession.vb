Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports SolidEdgeDraft_VALRETIA
Imports VALRETIATool.VALRETIAToolInterfaces1

' The tool keeps its session in shared members, as one tool in one host does: one test at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Joins the Tolerance Table tool as the host add-in does: the tool is loaded from the install
''' folder's Tools/ through its interfaces and initialized with a Solid Edge stand-in session and a
''' global preference folder; a message box the tool shows is read and answered with OK.
''' </summary>
Friend Class ToolSession
    Implements IDisposable

    Public Shared ReadOnly InstallDir As String = FindInstallDir()
    Public ReadOnly Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "clstab-" & Guid.NewGuid().ToString("N"))).FullName
    Public ReadOnly GlobalPath As String = Directory.CreateDirectory(Path.Combine(Folder, "global")).FullName
    Public ReadOnly Messages As New List(Of String)
    Public ReadOnly Application As New SolidEdgeFramework_VALRETIA.Application()
    Public Info As IPBUToolInfo
    Public Tool As IPBUTool
    Public Document As DraftDocument
    Private WithEvents AnswerTimer As New Timer With {.Interval = 50}

    Private Shared Function FindInstallDir() As String
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        While Not File.Exists(Path.Combine(dir, "Directory.Build.props"))
            dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Return Path.Combine(dir, "install")
    End Function

    ''' <summary>Loads the tool's classes from Tools/ as the host does, without starting the tool.</summary>
    Public Sub Load()
        Dim asm As Assembly = Assembly.LoadFrom(Path.Combine(InstallDir, "Tools", "VALRETIASEToolToleranceTable.dll"))
        Info = CType(asm.CreateInstance("VALRETIA.SETool.ToleranceTable.VALRETIAToolInfo"), IPBUToolInfo)
        Tool = CType(asm.CreateInstance("VALRETIA.SETool.ToleranceTable.VALRETIATool"), IPBUTool)
    End Sub

    ''' <summary>Clears a shared field of one of the tool's classes, as a host process that starts afresh has it.</summary>
    Public Sub ClearShared(className As String, field As String)
        Tool.GetType().Assembly.GetType("VALRETIA.SETool.ToleranceTable." & className).
            GetField(field, BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Nothing)
    End Sub

    ''' <summary>Starts the tool; withPrefs copies the shipped ClsTab.xml into the global folder. A tool
    ''' already loaded is started as it is, without setting its info's language.</summary>
    Public Function Initialize(Optional withPrefs As Boolean = True, Optional withApplication As Boolean = True) As Boolean
        If withPrefs Then File.Copy(Path.Combine(InstallDir, "GlobalPrefs", "ClsTab.xml"), Path.Combine(GlobalPath, "ClsTab.xml"))
        If Tool Is Nothing Then
            Load()
            Info.SetLanguage("en-US")
        End If
        Return Answering(Function() Tool.InitializeToolEx("en-US", If(withApplication, Application, Nothing), GlobalPath))
    End Function

    ''' <summary>Opens a copy of a draft file holding the given sheet content, its distance unit in mm (17) unless given.</summary>
    Public Sub OpenDraft(sheetContent As String, Optional units As Integer = 17)
        Dim file As String = Path.Combine(Folder, "test.dft")
        IO.File.WriteAllText(file, "<Document Type=""Draft"" ActiveSheet=""Sheet1""><Unit Type=""1"" Units=""" & units & """ />" &
            "<DimStyle Name=""ISO"" PrimaryUnits=""igDimLinHundredthsMil"" PrimaryLinearToleranceUnits=""igDimLinHundredthsMil"" />" &
            "<Sheet Name=""Sheet1"" Section=""Working"" SheetWidth=""0.42"" SheetHeight=""0.297"">" & sheetContent & "</Sheet></Document>")
        Document = CType(Application.Documents.Open(file), DraftDocument)
    End Sub

    Public Shared Function Dimension(name As String, value As Double, display As String, Optional attributes As String = "") As String
        Return String.Format(Globalization.CultureInfo.InvariantCulture,
            "<Dimension Name=""{0}"" DisplayName=""{0}"" Style=""ISO"" DimensionType=""igDimTypeLinear"" Value=""{1}"" DisplayType=""{2}"" {3} />",
            name, value, display, attributes)
    End Function

    Public Sub RunCommand(index As Short)
        Answering(Function()
                      Tool.StartCommand(index, Document)
                      Return True
                  End Function)
    End Sub

    Public Sub RunSolidEdgeCommand(id As Integer)
        Answering(Function()
                      Application.StartCommand(id)
                      Return True
                  End Function)
    End Sub

    ''' <summary>The texts of the table's text boxes, row by row.</summary>
    Public Function TableTexts() As List(Of String)
        Dim texts As New List(Of String)
        Dim groups = Document.ActiveSheet.Groups
        For g As Integer = 1 To groups.Count
            For t As Integer = 1 To groups.Item(g).TextBoxes.Count
                texts.Add(groups.Item(g).TextBoxes.Item(t).Text)
            Next
        Next
        Return texts
    End Function

    Private Function Answering(action As Func(Of Boolean)) As Boolean
        AnswerTimer.Start()
        Try
            Return action()
        Finally
            AnswerTimer.Stop()
        End Try
    End Function

    ''' <summary>Reads an open message box (Mono keeps its text in msgbox_text) and presses OK.</summary>
    Private Sub AnswerTimer_Tick(sender As Object, e As EventArgs) Handles AnswerTimer.Tick
        For Each form As Form In Windows.Forms.Application.OpenForms.Cast(Of Form).ToList()
            Dim textField As FieldInfo = form.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
            If textField IsNot Nothing Then
                Messages.Add(CStr(textField.GetValue(form)))
                form.DialogResult = DialogResult.OK
                form.Close()
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Tool IsNot Nothing Then Tool.TerminateTool()
        AnswerTimer.Dispose()
        Directory.Delete(Folder, True)
    End Sub
End Class
