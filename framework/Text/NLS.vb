Imports System.IO
Imports System.Text.RegularExpressions

Namespace VALRETIA.Framework.Text

    ''' <summary>
    ''' Language texts of one application, read from "&lt;AppName&gt;_lan_&lt;code&gt;.txt" in LangFilePath.
    ''' The file holds "[Section]" lines and "Entry=Value" lines below them (";" starts a comment);
    ''' a text is addressed as "Section.Entry". A value takes positional arguments "%1".."%9" and
    ''' may insert another entry with "&amp;R(Section.Entry)".
    ''' Return codes: 0 ok, 1 key not found, 2 substitute error, 3 value error.
    ''' </summary>
    Public Class NLS

        Private ReadOnly _Texts As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Private _Language As String = ""
        Private _LastError As String = ""

        Private Shared ReadOnly ArgPattern As New Regex("%(\d)")
        Private Shared ReadOnly RefPattern As New Regex("&R\(([^)]*)\)")

        Public Property AppName As String = ""
        Public Property LangFilePath As String = ""

        Public Sub New()
        End Sub

        ''' <summary>Loads the language at once; LastError tells whether it worked.</summary>
        Public Sub New(appName As String, language As String, langFilePath As String)
            Me.AppName = appName
            Me.LangFilePath = langFilePath
            Me.Language = language
        End Sub

        ''' <summary>"" when the last load worked, else its error text.</summary>
        Public ReadOnly Property LastError As String
            Get
                Return _LastError
            End Get
        End Property

        ''' <summary>
        ''' Setting loads the file of that language; a code such as "en-US" falls back to the "en"
        ''' file. The getter gives the language loaded, or "" when loading failed.
        ''' </summary>
        Public Property Language As String
            Get
                Return _Language
            End Get
            Set(value As String)
                _Texts.Clear()
                _Language = ""
                Dim file As String = FindLanguageFile(value)
                If file Is Nothing Then
                    _LastError = String.Format("No language file {0}_lan_{1}.txt in ""{2}""", AppName, value, LangFilePath)
                    Return
                End If
                Try
                    ReadFile(file)
                    _Language = value
                    _LastError = ""
                Catch ex As Exception
                    _Texts.Clear()
                    _LastError = ex.Message
                End Try
            End Set
        End Property

        Private Function FindLanguageFile(language As String) As String
            If String.IsNullOrEmpty(language) OrElse String.IsNullOrEmpty(LangFilePath) OrElse Not Directory.Exists(LangFilePath) Then Return Nothing
            Dim codes As New List(Of String) From {language}
            If language.Contains("-") Then codes.Add(language.Substring(0, language.IndexOf("-"c)))
            Dim files As String() = Directory.GetFiles(LangFilePath)
            For Each code As String In codes
                Dim wanted As String = AppName & "_lan_" & code & ".txt"
                For Each f As String In files
                    If String.Equals(Path.GetFileName(f), wanted, StringComparison.OrdinalIgnoreCase) Then Return f
                Next
            Next
            Return Nothing
        End Function

        Private Sub ReadFile(file As String)
            Dim section As String = ""
            For Each rawLine As String In System.IO.File.ReadAllLines(file)
                Dim line As String = rawLine.Trim()
                If line = "" OrElse line.StartsWith(";") Then Continue For
                If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                    section = line.Substring(1, line.Length - 2).Trim()
                    Continue For
                End If
                Dim eq As Integer = line.IndexOf("="c)
                If eq <= 0 Then Continue For
                _Texts(section & "." & line.Substring(0, eq).Trim()) = line.Substring(eq + 1).Trim()
            Next
        End Sub

        Public Function GetNLString(key As String) As String
            Dim rc As Integer
            Return GetNLString(key, rc, New String() {})
        End Function

        Public Function GetNLString(key As String, ParamArray args() As String) As String
            Dim rc As Integer
            Return GetNLString(key, rc, args)
        End Function

        Public Function GetNLString(key As String, ByRef rc As Integer) As String
            Return GetNLString(key, rc, New String() {})
        End Function

        ''' <summary>
        ''' The text of "Section.Entry" with its arguments put in; on rc 1 the key itself.
        ''' </summary>
        Public Function GetNLString(key As String, ByRef rc As Integer, ParamArray args() As String) As String
            rc = 0
            Dim value As String = Nothing
            If Not _Texts.TryGetValue(key, value) Then
                rc = 1
                Return key
            End If
            value = ResolveReferences(value, New List(Of String) From {key}, rc)
            Dim substRc As Integer = 0
            value = ArgPattern.Replace(value,
                Function(m As Match)
                    Dim n As Integer = CInt(m.Groups(1).Value)
                    If args Is Nothing OrElse n < 1 OrElse n > args.Length Then
                        substRc = 2
                        Return m.Value
                    End If
                    Return args(n - 1)
                End Function)
            If rc = 0 Then rc = substRc
            Return value
        End Function

        Private Function ResolveReferences(value As String, path As List(Of String), ByRef rc As Integer) As String
            Dim refRc As Integer = rc
            Dim result As String = RefPattern.Replace(value,
                Function(m As Match)
                    Dim refKey As String = m.Groups(1).Value
                    Dim refValue As String = Nothing
                    If path.Contains(refKey, StringComparer.OrdinalIgnoreCase) OrElse Not _Texts.TryGetValue(refKey, refValue) Then
                        refRc = 3
                        Return m.Value
                    End If
                    Return ResolveReferences(refValue, New List(Of String)(path) From {refKey}, refRc)
                End Function)
            rc = refRc
            Return result
        End Function

        ''' <summary>The entry as an Integer; rc 3 when its text is no number.</summary>
        Public Function GetNLInt(key As String, ByRef rc As Integer) As Integer
            Dim text As String = GetNLString(key, rc)
            If rc <> 0 Then Return 0
            Dim result As Integer
            If Not Integer.TryParse(text, result) Then rc = 3
            Return result
        End Function

        Public Function NLTranslate(section As String, key As String, ParamArray args() As String) As String
            Dim rc As Integer
            Return GetNLString(section & "." & key, rc, args)
        End Function

    End Class

End Namespace
