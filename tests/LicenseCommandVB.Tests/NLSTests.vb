Imports System.IO
Imports VALRETIA.Framework.Text
Imports Xunit

''' <summary>Language files and the lookup rules the tools and the utility rest on.</summary>
Public Class NLSTests
    Implements IDisposable

    ''' <summary>
    ''' Each instance writes its own language file into a fresh temp folder, which Dispose deletes.
    ''' </summary>
    Private ReadOnly folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "nls-" & Guid.NewGuid().ToString("N"))).FullName

    Public Sub New()
        ' The file covers placeholders, a reference to another key, a key that refers to itself, a
        ' reference to a missing key, and a section holding an integer and a text.
        File.WriteAllLines(Path.Combine(folder, "Demo_LAN_EN.txt"), {
            "; comment", "[Msg]", "Hello=Hello %1, you are %2", "Name=Tool", "Ref=Use &R(Msg.Name) now",
            "Loop=&R(Msg.Loop)", "Broken=&R(Msg.Missing)", "[Cmd1]", "CmdStyle=3", "CmdText=Refresh"})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub RegionalLanguageFindsTheLanguageFileWithoutRegardToCase()
        ' The app name is lower case and the code is regional, yet Demo_LAN_EN.txt is still found;
        ' keys are also matched without regard to case.
        Dim nls As New NLS("demo", "en-US", folder)
        Assert.Equal("", nls.LastError)
        Assert.Equal("en-US", nls.Language)
        Assert.Equal("Refresh", nls.GetNLString("cmd1.cmdtext"))
    End Sub

    <Fact>
    Public Sub MissingLanguageLeavesAnErrorAndNoLanguage()
        Dim nls As New NLS With {.LangFilePath = "", .AppName = "Demo"}
        ' Path and app name are set first, because setting Language is what looks for the file.
        nls.LangFilePath = folder
        nls.Language = "fr-FR"
        Assert.NotEqual("", nls.LastError)
        ' A failed lookup clears Language and fills LastError; the later successful lookup empties
        ' LastError again.
        Assert.Equal("", nls.Language)
        nls.Language = "en-US"
        Assert.Equal("", nls.LastError)
    End Sub

    <Fact>
    Public Sub ReturnCodesTellWhatWentWrong()
        Dim nls As New NLS("Demo", "en", folder)
        ' Preset to -1 so the first assert proves that the call writes the code.
        Dim rc As Integer = -1
        Assert.Equal("Hello Ann, you are 7", nls.GetNLString("Msg.Hello", rc, "Ann", "7"))
        Assert.Equal(0, rc)
        ' Codes: 0 found; 1 key missing, with the key itself returned; 2 fewer arguments than
        ' placeholders, the rest staying as %n; 3 a reference that loops or cannot be resolved.
        Assert.Equal("Msg.Nothing", nls.GetNLString("Msg.Nothing", rc))
        Assert.Equal(1, rc)
        Assert.Equal("Hello Ann, you are %2", nls.GetNLString("Msg.Hello", rc, "Ann"))
        Assert.Equal(2, rc)
        Assert.Equal("Use Tool now", nls.GetNLString("Msg.Ref", rc))
        Assert.Equal(0, rc)
        nls.GetNLString("Msg.Loop", rc)
        Assert.Equal(3, rc)
        nls.GetNLString("Msg.Broken", rc)
        Assert.Equal(3, rc)
    End Sub

    <Fact>
    Public Sub IntegersAndSectionTranslation()
        Dim nls As New NLS("Demo", "en", folder)
        Dim rc As Integer
        Assert.Equal(3, nls.GetNLInt("Cmd1.CmdStyle", rc))
        Assert.Equal(0, rc)
        ' A text where an integer is expected also gives code 3.
        nls.GetNLInt("Cmd1.CmdText", rc)
        Assert.Equal(3, rc)
        ' NLTranslate(section, key, args) yields the same text as GetNLString with "section.key"
        ' and no code argument.
        Assert.Equal("Hello Bob, you are %2", nls.NLTranslate("Msg", "Hello", "Bob"))
        Assert.Equal("Hello Bob, you are %2", nls.GetNLString("Msg.Hello", "Bob"))
    End Sub

End Class
