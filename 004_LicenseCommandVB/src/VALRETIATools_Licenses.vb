Option Explicit On

Imports Microsoft.Win32

''' <summary>
''' Holds the license state for one product version. It can parse a license string
''' (EvaluateLicenseString) or load from the local machine registry (ReadAllLicenses), answers
''' per-tool checks through TestLicense and TestLicense1, and writes the state back with
''' SaveAllLicenses. Both load paths overwrite the shared fields, so every check reflects whichever
''' load ran last.
''' </summary>
Friend Class VALRETIATools_Licenses

    ''' <summary>
    ''' Undefined is the zero value, so a failed Enum.TryParse leaves the form at Undefined.
    ''' ReadAllLicenses treats every value up to Unknown as no license.
    ''' </summary>
    Friend Enum ELicenseForm
        Undefined
        Unknown
        Normal
        Demo
        Subscription
    End Enum
    ''' <summary>
    ''' Slot n-1 holds tool index n. ReadLicense grows the array with ReDim Preserve, and slots for
    ''' tools without a key keep a default TLicense whose LicUID is Nothing.
    ''' </summary>
    Private _Licenses() As TLicense
    Private _ValidLicenses As Boolean = False
    ''' <summary>
    ''' Grows only through AddErrorText. No method in this class clears it, so messages from earlier
    ''' loads remain.
    ''' </summary>
    Private _LicenseErrorText As String = ""
    Private _LicenseToolCount As Integer = 0
    ''' <summary>
    ''' Selects the "Version N" registry key for reading and saving. Zero makes SaveAllLicenses
    ''' return False.
    ''' </summary>
    Private _LicenseVersion As Integer = 0
    Private _LicenseFileVersion As Integer = 0
    Private _LicenseForm As ELicenseForm = ELicenseForm.Unknown
    ''' <summary>
    ''' Validity window for demo and subscription licenses. For a subscription string,
    ''' EvaluateLicenseString sets only the end.
    ''' </summary>
    Private _LicenseDatumVon As Date = New Date(1800, 1, 2)
    Private _LicenseDatumBis As Date = New Date(1800, 1, 3)
    ''' <summary>
    ''' Seat count. It stays 1 unless a subscription string or the stored properties set it.
    ''' </summary>
    Private _LicenseCount As Integer = 1

    'Lesen und Schreiben der Daten
    Private Const MACHINE_ROOT As String = "HKEY_LOCAL_MACHINE"
    ''' <summary>
    ''' Only compared in DeleteKey; no method here reads or writes the current-user hive otherwise.
    ''' </summary>
    Private Const USER_ROOT As String = "HKEY_CURRENT_USER"

    ''' <summary>
    ''' Relative to SOFTWARE and used only by DeleteKey. Together with "Lic" it names the same
    ''' subtree that SaveLicense and ReadLicense address as "Software\...\Version N\Lic\NN".
    ''' </summary>
    Private Const REG_KEY_LIC_BASE As String = "VALRETIA\SE Tools\Version "
    Private Const REG_KEY_LIC As String = "\Lic\"
    ''' <summary>
    ''' Value name of the encrypted copy of form, count and dates. ReadAllLicenses prefers it over
    ''' the clear-text values, and CheckLicenseValues compares the two.
    ''' </summary>
    Private Const REG_LIC_PROPS As String = "ToolLicProps"
    Private Const REG_TOOL_COUNT As String = "ToolCount"
    Private Const REG_MODE As String = "LicenseMode"
    Private Const REG_LIC_COUNT As String = "LicenseCount"
    Private Const REG_TEST_START As String = "TestStartDate"
    Private Const REG_TEST_END As String = "TestEndDate"
    Private Const REG_TOOL_SHORT_NAME As String = "ShortName"
    Private Const REG_TOOL_NAME As String = "Name"
    Private Const REG_TOOL_KEY As String = "Key"

    Public ReadOnly Property ValidLicenses As Boolean
        Get
            Return _ValidLicenses
        End Get
    End Property
    Public ReadOnly Property LicenseErrorText As String
        Get
            Return _LicenseErrorText
        End Get
    End Property
    Public ReadOnly Property LicenseCount As Integer
        Get
            Return _LicenseCount
        End Get
    End Property
    Public ReadOnly Property LicenseToolCount As Integer
        Get
            Return _LicenseToolCount
        End Get
    End Property
    ''' <summary>
    ''' Equals the highest 1-based tool index. EvaluateLicenseString or ReadAllLicenses must have
    ''' allocated _Licenses first.
    ''' </summary>
    Public ReadOnly Property MaxIndex As Integer
        Get
            Return _Licenses.Length
        End Get
    End Property
    Public ReadOnly Property LicenseVersion As Integer
        Get
            Return _LicenseVersion
        End Get
    End Property
    Public ReadOnly Property LicenseFileVersion As Integer
        Get
            Return _LicenseFileVersion
        End Get
    End Property
    Public ReadOnly Property LicenseForm As ELicenseForm
        Get
            Return _LicenseForm
        End Get
    End Property
    ''' <summary>
    ''' Returns the enum name, such as "Subscription". SaveAllLicenses stores it as LicenseMode, and
    ''' ReadAllLicenses parses it back with Enum.TryParse.
    ''' </summary>
    Public ReadOnly Property LicenseFormName As String
        Get
            Return [Enum].GetName(GetType(ELicenseForm), _LicenseForm)
        End Get
    End Property
    ''' <summary>
    ''' Zero-based, unlike TestLicense and SaveLicense, which take the 1-based tool index.
    ''' </summary>
    Default Friend ReadOnly Property License(index As Integer) As TLicense
        Get
            Return _Licenses(index)
        End Get
    End Property
    Public ReadOnly Property LicenseValidFrom() As Date
        Get
            Return _LicenseDatumVon
        End Get
    End Property
    Public ReadOnly Property LicenseValidTo() As Date
        Get
            Return _LicenseDatumBis
        End Get
    End Property

    ''' <summary>
    ''' Builds a one-line summary whose text depends on the form. The remaining days come from
    ''' DaysToLicenseEnd with the current time, and invalid or unknown states fall back to the
    ''' accumulated error text.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim Result As String

        If _ValidLicenses Then
            If _LicenseForm = ELicenseForm.Normal Then
                Result = String.Format("License for {0}, file version: {1}, Tools Licensed: {2}", _LicenseVersion, _LicenseFileVersion, _LicenseToolCount)
            ElseIf _LicenseForm = ELicenseForm.Demo Then
                Result = String.Format("Demo license for {0}, file version: {1}, tools licensed: {2} period from {3} to {4}, {5} days left", _LicenseVersion, _LicenseFileVersion, _LicenseToolCount, _LicenseDatumVon.ToString("d"), _LicenseDatumBis.ToString("d"), DaysToLicenseEnd(Now).ToString())
            ElseIf _LicenseForm = ELicenseForm.Subscription Then
                Result = String.Format("Subscription license for {0}, file version: {1}, license count: {2}, tools licensed: {3} period from {4} to {5}, {6} days left", _LicenseVersion, _LicenseFileVersion, _LicenseCount, _LicenseToolCount, _LicenseDatumVon.ToString("d"), _LicenseDatumBis.ToString("d"), DaysToLicenseEnd(Now).ToString())
            Else
                Result = "Unknown license form: " & LicenseErrorText
            End If
        Else
            Result = "No valid Licenses: " & LicenseErrorText
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Parses a '#'-separated license string. Section 0 splits on ':' into file version, form name,
    ''' two form-dependent fields and one UID per tool, where "0" marks an unlicensed tool. Each
    ''' later section is "index:short name:name" for the next licensed tool. Returns the licensed
    ''' tool count, or 0 on any error or version mismatch.
    ''' </summary>
    Friend Function EvaluateLicenseString(InputString As String, ThisVersion As Integer) As Integer
        Dim Tokens() As String
        Dim Toke() As String
        Dim ID() As String
        Dim KeyIndex As Integer = 0
        Dim Errors As Boolean
        Dim i As Integer
        Dim CountLicensedTools As Integer = 0

        _ValidLicenses = False
        _LicenseToolCount = 0
        Try
            Tokens = InputString.Split("#")
            Toke = Tokens(0).Split(":")
            ' One slot per UID field: a header with six fields yields two slots, for tools 1 and
            ' 2.
            ReDim _Licenses(Toke.Length - 4 - 1)

            KeyIndex = 1
            Errors = False
            ' Implicit conversion: a non-numeric version throws, and the outer handler marks the
            ' string as erroneous.
            _LicenseFileVersion = Toke(0)
            ' On an unknown name, TryParse sets the form to its zero value, Undefined. Numeric
            ' text is also accepted.
            [Enum].TryParse(Toke(1), _LicenseForm)
            If _LicenseForm = ELicenseForm.Demo Then
                _LicenseDatumVon = CompactDateToDate(Toke(2))
                _LicenseDatumBis = CompactDateToDate(Toke(3))
            ElseIf _LicenseForm = ELicenseForm.Subscription Then
                ' Subscription strings carry a seat count in place of a start date, so
                ' _LicenseDatumVon keeps its previous value.
                Integer.TryParse(Toke(2), _LicenseCount)
                _LicenseDatumBis = CompactDateToDate(Toke(3))
            End If
            ' The string counts only if its file version is at least the requested one. For
            ' example, file version 5 licenses version 4 and records 4 as _LicenseVersion, while
            ' file version 3 against version 4 returns 0.
            If ThisVersion = 0 Then
                _LicenseVersion = 0
                _LicenseFileVersion = 0
                _ValidLicenses = False
                Return 0
            ElseIf _LicenseFileVersion >= ThisVersion Then
                _LicenseVersion = ThisVersion
            Else
                _LicenseVersion = 0
                _ValidLicenses = False
                Return 0
            End If

            ' KeyIndex advances only for non-zero UIDs, so the detail sections must follow the
            ' order of the licensed tools in the header.
            For i = 4 To Toke.GetUpperBound(0)
                If Toke(i) <> "0" Then
                    Try
                        ID = Tokens(KeyIndex).Split(":")
                        ' Field i is tool i-3, so the detail section for header field 6 must start
                        ' with "3". A mismatch sets Errors, but the slot is still filled.
                        If i - 3 = CInt(ID(0)) Then
                            _Licenses(i - 4).LicIndex = ID(0)
                            _LicenseToolCount += 1
                        Else
                            Errors = True
                        End If
                        _Licenses(i - 4).LicUID = Toke(i)
                        _Licenses(i - 4).LicSEVersion = _LicenseVersion
                        _Licenses(i - 4).LicShortName = ID(1)
                        _Licenses(i - 4).LicName = ID(2)
                        KeyIndex = KeyIndex + 1
                    Catch ex As Exception
                        ' A missing detail section or too few fields lands here, which makes the
                        ' whole result invalid.
                        Errors = True
                    End Try
                End If
            Next
        Catch ex As Exception
            Errors = True
        End Try

        ' Any error discards the count, although slots already filled are kept.
        If Errors Then
            _ValidLicenses = False
            CountLicensedTools = 0
        Else
            _ValidLicenses = True
            CountLicensedTools = LicenseToolCount
        End If

        Return CountLicensedTools
    End Function
    ''' <summary>
    ''' Replaces the version that selects the registry key for later saves and reads. Versions
    ''' already stored per tool are not changed.
    ''' </summary>
    Friend Sub ForceSEVersion(SEMainVersion As Integer)
        _LicenseVersion = SEMainVersion
    End Sub
    ''' <summary>
    ''' Checks one tool, given its 1-based index, UID and requested version, and returns the first
    ''' failing reason. Without a valid load the result stays LicenseNotFound, as it also does for a
    ''' valid load whose form is Undefined or Unknown.
    ''' </summary>
    Friend Function TestLicense1(ToolIndex As Integer, ToolVersion As Integer, ToolID As String, TestDate As Date) As SEAddinToolInfo.ELicenseStatus
        TestLicense1 = SEAddinToolInfo.ELicenseStatus.LicenseNotFound
        If _ValidLicenses Then
            ' Indexes run from 1 to the slot count; outside that range the result is
            ' LicenseInvalid.
            If ToolIndex >= 1 And ToolIndex <= _Licenses.Length Then
                If Not _Licenses(ToolIndex - 1).LicUID Is Nothing Then
                    ' The UID comparison ignores case. A slot with no UID or a different one gives
                    ' LicenseInvalid.
                    If ToolID.ToLower = _Licenses(ToolIndex - 1).LicUID.ToLower Then
                        ' A tool needing a newer version than the one licensed fails with
                        ' LicenseVersionFail.
                        If ToolVersion <= _Licenses(ToolIndex - 1).LicSEVersion Then
                            If _LicenseForm = ELicenseForm.Demo Then
                                Try
                                    ' Comparing against the day after the end accepts any time on
                                    ' the last day. The start is inclusive from its stored time.
                                    If TestDate >= _LicenseDatumVon And TestDate < _LicenseDatumBis.AddDays(1) Then
                                        TestLicense1 = SEAddinToolInfo.ELicenseStatus.LicenseOK
                                    Else
                                        TestLicense1 = SEAddinToolInfo.ELicenseStatus.LicenseDateFail
                                    End If
                                Catch ex As Exception
                                End Try
                            ElseIf _LicenseForm = ELicenseForm.Subscription Then
                                Try
                                    ' Subscriptions check only the end, so any earlier date
                                    ' passes.
                                    If TestDate < _LicenseDatumBis.AddDays(1) Then
                                        TestLicense1 = SEAddinToolInfo.ELicenseStatus.LicenseOK
                                    Else
                                        TestLicense1 = SEAddinToolInfo.ELicenseStatus.LicenseDateFail
                                    End If
                                Catch ex As Exception
                                End Try
                            ElseIf _LicenseForm = ELicenseForm.Normal Then
                                TestLicense1 = SEAddinToolInfo.ELicenseStatus.LicenseOK
                            End If
                        Else
                            TestLicense1 = SEAddinToolInfo.ELicenseStatus.LicenseVersionFail
                        End If
                    Else
                        TestLicense1 = SEAddinToolInfo.ELicenseStatus.LicenseInvalid
                    End If
                Else
                    TestLicense1 = SEAddinToolInfo.ELicenseStatus.LicenseInvalid
                End If
            Else
                TestLicense1 = SEAddinToolInfo.ELicenseStatus.LicenseInvalid
            End If
        End If
    End Function
    ''' <summary>
    ''' Reduces TestLicense1 to yes or no: every status except LicenseOK gives False.
    ''' </summary>
    Friend Function TestLicense(ToolIndex As Integer, ToolVersion As Integer, ToolID As String, TestDate As Date) As Boolean
        TestLicense = (TestLicense1(ToolIndex, ToolVersion, ToolID, TestDate) = SEAddinToolInfo.ELicenseStatus.LicenseOK)
    End Function
    ''' <summary>
    ''' Loads the license for one version from the local machine registry. An encrypted property
    ''' value, when present, supplies form, count and dates. Clear-text values are read as well, and
    ''' CheckLicenseValues rejects the license when the two disagree. Returns the number of accepted
    ''' tools, which is 0 for version 0, for an undefined or unknown form, or after a tool fails its
    ''' date check.
    ''' </summary>
    Friend Function ReadAllLicenses(ThisVersion As Integer) As Integer
        Dim ClearLicForm As ELicenseForm = ELicenseForm.Unknown
        Dim ClearLicCount As Integer = 0
        Dim ClearLicStart As Date = New Date(1800, 1, 1)
        Dim ClearLicEnd As Date = New Date(1800, 1, 1)
        Dim RegString As String
        Dim CountLicensedTools As Integer
        Dim LicLoop As Integer
        Dim FoundCryptLic As Boolean = False

        _ValidLicenses = False
        _LicenseVersion = ThisVersion
        _LicenseFileVersion = 0
        _LicenseToolCount = 0
        _LicenseDatumVon = New Date(1800, 1, 1)
        _LicenseDatumBis = New Date(1800, 1, 1)
        If ThisVersion = 0 Then
            Return 0
        End If

        ' SaveAllLicenses writes under this same key, and ReadLicense appends "\Lic\NN" to it.
        RegString = "Software\VALRETIA\SE Tools\Version " & ThisVersion.ToString
        _LicenseForm = ELicenseForm.Undefined
        FoundCryptLic = False
        Try
            Dim LicProps As String = CStr(Registry.GetValue(MACHINE_ROOT & "\" & RegString, REG_LIC_PROPS, ""))
            ' An empty or missing value means there is no encrypted copy; the clear-text mode then
            ' decides the form.
            FoundCryptLic = Not (String.IsNullOrEmpty(LicProps))
            If FoundCryptLic Then
                If Not SplitLicenseProps(DecryptText(LicProps), _LicenseForm, _LicenseCount, _LicenseDatumVon, _LicenseDatumBis) Then
                    AddErrorText("Invalid License Properties")
                    _LicenseForm = ELicenseForm.Unknown
                End If
            End If
        Catch ex As Exception
            _LicenseForm = ELicenseForm.Undefined
        End Try
        Try
            Dim ClearLicFormName As String = CStr(Registry.GetValue(MACHINE_ROOT & "\" & RegString, REG_MODE, ""))
            If ClearLicFormName <> "" Then
                [Enum].TryParse(ClearLicFormName, ClearLicForm)
                ' A mode that parses to Undefined is treated as Unknown, which the check below
                ' rejects the same way.
                If ClearLicForm = 0 Then ClearLicForm = ELicenseForm.Unknown
            End If
        Catch ex As Exception
        End Try
        If Not FoundCryptLic Then _LicenseForm = ClearLicForm


        CountLicensedTools = 0
        ' Undefined and Unknown both end here with a one-slot empty array, version 0 and reset
        ' dates, so SaveAllLicenses will refuse to save.
        If LicenseForm <= ELicenseForm.Unknown Then
            ReDim _Licenses(0)
            _LicenseVersion = 0
            _LicenseCount = 0
            _LicenseDatumVon = New Date(1800, 1, 1)
            _LicenseDatumBis = New Date(1800, 1, 1)
        Else
            Try
                ReDim _Licenses(0)
                ' The stored tool count bounds the loop below: reading stops once that many tools
                ' are accepted.
                _LicenseToolCount = CInt(Registry.GetValue(MACHINE_ROOT & "\" & RegString, REG_TOOL_COUNT, "0"))
                Integer.TryParse(Registry.GetValue(MACHINE_ROOT & "\" & RegString, REG_LIC_COUNT, "1"), ClearLicCount)
                If _LicenseForm <> ELicenseForm.Normal Then
                    ' Clear-text dates are read for comparison even when the encrypted copy
                    ' already set the fields. Missing values fall back to compact text that
                    ' converts to the same default date.
                    ClearLicStart = CompactDateToDate(Registry.GetValue(MACHINE_ROOT & "\" & RegString, REG_TEST_START, "18000101"))
                    ClearLicEnd = CompactDateToDate(Registry.GetValue(MACHINE_ROOT & "\" & RegString, REG_TEST_END, "18000101"))
                    If Not FoundCryptLic Then
                        _LicenseDatumVon = ClearLicStart
                        _LicenseDatumBis = ClearLicEnd
                    End If
                End If
                ' Assumed valid until a tool fails. A failure zeroes the counts, but the loop
                ' keeps reading later keys.
                _ValidLicenses = True
                ' Tool keys are numbered 01 to 99. Gaps are skipped because ReadLicense returns
                ' False for a missing key.
                For LicLoop = 1 To 99
                    If ReadLicense(LicLoop) Then
                        If LicenseForm = ELicenseForm.Normal OrElse CheckToolDateInterval(_Licenses(LicLoop - 1)) Then
                            CountLicensedTools += 1
                        Else
                            _ValidLicenses = False
                            _LicenseCount = 0
                            CountLicensedTools = 0
                            _LicenseToolCount = 0
                        End If
                    End If
                    If LicLoop > 99 Or CountLicensedTools >= LicenseToolCount Then Exit For
                Next
            Catch ex As Exception
            End Try
            ' Runs even after an exception in the block above, so a partly read registry is still
            ' compared against the clear-text values.
            CheckLicenseValues(FoundCryptLic, ClearLicForm, ClearLicCount, ClearLicStart, ClearLicEnd)
        End If

        Return CountLicensedTools
    End Function
    ''' <summary>
    ''' Rewrites the registry for _LicenseVersion. Mode and tool count are cleared and the Lic
    ''' subtree deleted before anything new is written, so writes that stop partway leave a state
    ''' the next ReadAllLicenses does not accept. Returns True once all writes complete, and False
    ''' when any of them throws.
    ''' </summary>
    Friend Function SaveAllLicenses() As Boolean
        Dim LicLoop As Integer
        Dim RegString As String

        If _LicenseVersion = 0 Then Return False

        RegString = "Software\VALRETIA\SE Tools\Version " & _LicenseVersion
        Try
            Registry.SetValue(MACHINE_ROOT & "\" & RegString, REG_MODE, "")
            Registry.SetValue(MACHINE_ROOT & "\" & RegString, REG_TOOL_COUNT, "0")
            ' DeleteKey fails when the Lic subtree does not yet exist. Its result is overwritten
            ' by the loop and the Return below.
            SaveAllLicenses = DeleteKey(MACHINE_ROOT, REG_KEY_LIC_BASE & _LicenseVersion, "Lic")

            With Me
                ' Only slots with a UID are written, each under the subkey numbered by its 1-based
                ' index.
                For LicLoop = 1 To _Licenses.Length
                    If _Licenses(LicLoop - 1).LicUID <> "" Then
                        SaveAllLicenses = SaveLicense(LicLoop)
                        If Not SaveAllLicenses Then Exit For
                    End If
                Next
                ' The encrypted copy is empty when ValidLicenses is False, because
                ' CombineLicenseProps returns an empty string then.
                Registry.SetValue(MACHINE_ROOT & "\" & RegString, REG_LIC_PROPS, CryptText(CombineLicenseProps()))
                Registry.SetValue(MACHINE_ROOT & "\" & RegString, REG_MODE, LicenseFormName)
                Registry.SetValue(MACHINE_ROOT & "\" & RegString, REG_LIC_COUNT, LicenseCount.ToString)
                Registry.SetValue(MACHINE_ROOT & "\" & RegString, REG_TOOL_COUNT, LicenseToolCount.ToString)
                ' Dates are written for every form; for Normal they hold whatever the fields
                ' contain.
                Registry.SetValue(MACHINE_ROOT & "\" & RegString, REG_TEST_START, DateToCompactDate(_LicenseDatumVon))
                Registry.SetValue(MACHINE_ROOT & "\" & RegString, REG_TEST_END, DateToCompactDate(_LicenseDatumBis))
            End With
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Writes one tool's names and encrypted key under "Lic\NN", with NN the two-digit index; for
    ''' example, 7 gives "Lic\07". The key combines the tool's UID and version with the license-wide
    ''' dates and seat count. Returns False when the license is not valid, the slot has no UID, or a
    ''' write throws.
    ''' </summary>
    Friend Function SaveLicense(ToolIndex As Integer) As Boolean
        Dim RegString As String

        If _ValidLicenses And _Licenses(ToolIndex - 1).LicUID <> "" Then
            Try
                RegString = "Software\VALRETIA\SE Tools\Version " & _LicenseVersion & _
                            REG_KEY_LIC & Format(ToolIndex, "00")
                Registry.SetValue(MACHINE_ROOT & "\" & RegString, REG_TOOL_SHORT_NAME, _Licenses(ToolIndex - 1).LicShortName)
                Registry.SetValue(MACHINE_ROOT & "\" & RegString, REG_TOOL_NAME, _Licenses(ToolIndex - 1).LicName)
                Registry.SetValue(MACHINE_ROOT & "\" & RegString, REG_TOOL_KEY,
                    CryptText(CombineToolKey(_Licenses(ToolIndex - 1).LicUID, _Licenses(ToolIndex - 1).LicSEVersion,
                    DateToCompactDate(_LicenseDatumVon), DateToCompactDate(_LicenseDatumBis), _LicenseCount)))
                Return True
            Catch ex As Exception
                Return False
            End Try
        End If
    End Function
    ''' <summary>
    ''' Counts the end day itself, with whole days truncated toward zero. At noon the day before the
    ''' end, 12 hours remain: 0 days plus 1 gives 1. At noon on the end day, minus 12 hours also
    ''' truncates to 0, giving 1. At noon the day after, minus 1.5 days gives -1, plus 1 is 0.
    ''' </summary>
    Friend Function DaysToLicenseEnd(today As Date) As Integer
        Dim days As Integer

        If _LicenseForm = ELicenseForm.Normal Then
            ' Normal licenses return a fixed 1000 without looking at the dates.
            Return 1000
        End If

        days = (_LicenseDatumBis - today).Days + 1
        If days < 0 Then
            Return 0
        Else
            Return days
        End If
    End Function
    ''' <summary>
    ''' Loads tool key NN for the current _LicenseVersion into slot ToolIndex-1. Returns True only
    ''' when an encrypted key value exists and no exception occurs. The array grows to fit, so a key
    ''' at 05 with none before it gives five slots, four of them empty.
    ''' </summary>
    Private Function ReadLicense(ToolIndex As Integer) As Boolean
        Dim RegString As String
        Dim Key As String
        Dim LicUID As String = ""
        Dim LicVersion As Integer = 0
        Dim LicStartDate As String = ""
        Dim LicEndDate As String = ""
        Dim LicCount As Integer

        ReadLicense = False
        ' Lets a call made before any load still index the array.
        If _Licenses Is Nothing Then ReDim _Licenses(0)
        Try
            RegString = "Software\VALRETIA\SE Tools\Version " & _LicenseVersion.ToString & _
                        REG_KEY_LIC & Format(ToolIndex, "00")
            Key = CStr(Registry.GetValue(MACHINE_ROOT & "\" & RegString, REG_TOOL_KEY, ""))
            If Not String.IsNullOrEmpty(Key) Then
                If ToolIndex > _Licenses.Length Then ReDim Preserve _Licenses(ToolIndex - 1)
                ' The return value is not checked. Fields that SplitToolKey did not reach keep
                ' their empty defaults, and their dates become the default date below.
                SplitToolKey(DecryptText(Key), LicUID, LicVersion, LicStartDate, LicEndDate, LicCount)

                With _Licenses(ToolIndex - 1)
                    .LicUID = LicUID
                    .LicSEVersion = LicVersion
                    .LicIndex = ToolIndex
                    .LicStartDate = CompactDateToDate(LicStartDate)
                    .LicEndDate = CompactDateToDate(LicEndDate)
                    .LicenseCount = LicCount
                    .LicShortName = CStr(Registry.GetValue(MACHINE_ROOT & "\" & RegString, REG_TOOL_SHORT_NAME, ""))
                    .LicName = CStr(Registry.GetValue(MACHINE_ROOT & "\" & RegString, REG_TOOL_NAME, ""))
                End With
                ReadLicense = True
            End If
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Joins form name, seat count and both dates as compact text with ':', such as
    ''' "Demo:1:yyyyMMdd:yyyyMMdd"; SplitLicenseProps reads the same order. Returns an empty string
    ''' when the license is not valid.
    ''' </summary>
    Private Function CombineLicenseProps() As String
        If ValidLicenses Then
            CombineLicenseProps = String.Join(":", LicenseForm, LicenseCount, DateToCompactDate(LicenseValidFrom), DateToCompactDate(LicenseValidTo))
        Else
            CombineLicenseProps = ""
        End If
    End Function
    ''' <summary>
    ''' Reverses CombineLicenseProps. Too few fields or a non-numeric count set the form to Unknown,
    ''' record an error and return False. An unknown form name gives Undefined through TryParse
    ''' without failing.
    ''' </summary>
    Private Function SplitLicenseProps(LicProps As String, ByRef LicForm As ELicenseForm, ByRef LicCount As Integer, ByRef FromDate As String, ByRef ToDate As String) As Boolean
        Dim Tokens() As String

        Tokens = LicProps.Split(":")
        Try
            [Enum].TryParse(Tokens(0), LicForm)
            LicCount = CInt(Tokens(1))
            FromDate = CompactDateToDate(Tokens(2))
            ToDate = CompactDateToDate(Tokens(3))
            Return True
        Catch ex As Exception
            LicForm = ELicenseForm.Unknown
            AddErrorText("License Manipulated!!")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Fields are UID, version, start, end and seat count, separated by ':'. SplitToolKey expects
    ''' the same order, so the UID must not contain ':' for the split to line up.
    ''' </summary>
    Private Function CombineToolKey(UID As String, Version As Integer, FromDate As String, ToDate As String, LicenseCount As Integer) As String
        CombineToolKey = UID & ":" & Version.ToString & ":" & FromDate & ":" & ToDate & ":" & LicenseCount.ToString
    End Function
    ''' <summary>
    ''' Requires four fields; a missing fifth field, the seat count, becomes 1. Returns False when a
    ''' field is missing or the version or count is not numeric, leaving the later ByRef values
    ''' unchanged.
    ''' </summary>
    Private Function SplitToolKey(Key As String, ByRef UID As String, ByRef Version As Integer, ByRef FromDate As String, ByRef ToDate As String, ByRef LicenseCount As Integer) As Boolean
        Dim Tokens() As String

        Tokens = Key.Split(":")
        Try
            UID = Tokens(0)
            Version = CInt(Tokens(1))
            FromDate = Tokens(2)
            ToDate = Tokens(3)
            If Tokens.Count > 4 Then
                LicenseCount = CInt(Tokens(4))
            Else
                LicenseCount = 1
            End If

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ' Hier Datum umwandeln. Festsetzen auf 1.1.1800, falls der Tag für das kompakte Datum nicht angegeben ist.
    Private Function CompactDateToDate(DateIn As String) As Date
        ' Converts compact yyyyMMdd text by reordering its characters into day.month.year and
        ' parsing it with German culture. "0", text of six or fewer characters, and anything that
        ' does not parse as a date, such as month 13, all give the fixed default date.
        Dim DateIn1 As String
        Dim c As Globalization.CultureInfo

        If DateIn = "0" Then
            Return New Date(1800, 1, 1)
        End If

        c = New Globalization.CultureInfo("de-DE", True)
        ' Characters 0-3 are the year, 4-5 the month and 6-7 the day. A seven-character input
        ' makes Substring throw, and that exception is not caught here.
        If DateIn.Length > 6 Then
            DateIn1 = DateIn.Substring(6, 2) & "." & DateIn.Substring(4, 2) & "." & DateIn.Substring(0, 4)
        Else
            DateIn1 = "01.01.1800"
        End If
        Try
            Return Date.Parse(DateIn1, c, Globalization.DateTimeStyles.NoCurrentDateDefault)
        Catch ex As Exception
            Return New Date(1800, 1, 1)
        End Try
    End Function
    ''' <summary>
    ''' Produces the eight-character yyyyMMdd form that CompactDateToDate reads back.
    ''' </summary>
    Private Function DateToCompactDate(DateIn As Date) As String
        DateToCompactDate = Format(DateIn, "yyyy") & Format(DateIn, "MM") & Format(DateIn, "dd")
    End Function
    ''' <summary>
    ''' Deletes the subkey tree named ValueName below SOFTWARE\SubKey in the chosen hive; it removes
    ''' a key, not a value. Returns True only when SubKey exists and the deletion succeeds. A
    ''' missing tree, an unrecognised root or denied write access gives False.
    ''' </summary>
    Private Function DeleteKey(Root As String, SubKey As String, ValueName As String) As Boolean
        Dim HKEY As RegistryKey = Nothing
        Dim Sub1 As RegistryKey = Nothing

        DeleteKey = False
        Try
            If Root = USER_ROOT Then
                HKEY = Registry.CurrentUser.OpenSubKey("SOFTWARE", True)
            ElseIf Root = MACHINE_ROOT Then
                HKEY = Registry.LocalMachine.OpenSubKey("SOFTWARE", True)
            End If
            Try
                Sub1 = HKEY.OpenSubKey(SubKey, True)
                If Sub1 IsNot Nothing Then
                    Sub1.DeleteSubKeyTree(ValueName)
                    DeleteKey = True
                End If
            Catch ex As Exception
                DeleteKey = False
            End Try
            ' Both opened keys are closed whether or not the deletion succeeded.
            If Sub1 IsNot Nothing Then Sub1.Close()
            If HKEY IsNot Nothing Then HKEY.Close()
        Catch ex As Exception
            DeleteKey = False
        End Try
    End Function
    ''' <summary>
    ''' Compares the values now in the fields, possibly taken from the encrypted copy, with the
    ''' clear-text registry values. The license is invalidated on the first difference, checked in
    ''' the order form, count, start, end, with one error message per check.
    ''' </summary>
    Private Sub CheckLicenseValues(FoundCryptLic As Boolean, ClearLicForm As ELicenseForm, ClearLicCount As Integer, ClearLicStart As Date, ClearLicEnd As Date)
        If _LicenseForm <> ClearLicForm Then
            AddErrorText("License form changed")
            _ValidLicenses = False
            Exit Sub
        End If

        If _LicenseCount <> ClearLicCount Then
            AddErrorText("License count changed")
            _ValidLicenses = False
            Exit Sub
        End If

        ' Normal licenses have no dates to compare, and their encrypted copy is never written
        ' here.
        If _LicenseForm <> ELicenseForm.Normal Then
            If _LicenseDatumVon <> ClearLicStart Then
                AddErrorText("License start date changed")
                _ValidLicenses = False
                Exit Sub
            End If
            If _LicenseDatumBis <> ClearLicEnd Then
                AddErrorText("License end date changed")
                _ValidLicenses = False
                Exit Sub
            End If
            ' When only clear-text values existed and they passed, the encrypted copy is created
            ' from them, so the next read compares against it.
            If Not FoundCryptLic And ValidLicenses Then
                Try
                    Dim RegString As String = "Software\VALRETIA\SE Tools\Version " & _LicenseVersion.ToString
                    Registry.SetValue(MACHINE_ROOT & "\" & RegString, REG_LIC_PROPS, CryptText(CombineLicenseProps()))
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub
    ''' <summary>
    ''' Puts ", " between messages: "License form changed" followed by "Invalid License Properties"
    ''' gives "License form changed, Invalid License Properties".
    ''' </summary>
    Private Sub AddErrorText(Err As String)
        If Not String.IsNullOrEmpty(_LicenseErrorText) Then _LicenseErrorText &= ", "
        _LicenseErrorText &= Err
    End Sub
    ''' <summary>
    ''' For Normal, accepts only a tool key with both dates at the default, and otherwise switches
    ''' the form to Unknown. For other forms, the tool's dates must equal the license-wide dates
    ''' exactly, so a tool key saved with a different period fails.
    ''' </summary>
    Private Function CheckToolDateInterval(Lic As TLicense) As Boolean
        If _LicenseForm = ELicenseForm.Normal Then
            If Lic.LicStartDate = New Date(1800, 1, 1) And Lic.LicEndDate = New Date(1800, 1, 1) Then Return True
            _LicenseForm = ELicenseForm.Unknown
            Return False
        End If

        If Lic.LicStartDate <> _LicenseDatumVon Or Lic.LicEndDate <> _LicenseDatumBis Then
            AddErrorText(String.Format("Tool {0} has different license date interval", Lic.LicShortName))
            Return False
        End If
        Return True

    End Function

    ''' <summary>
    ''' One tool's entry; slot n-1 of _Licenses holds tool index n.
    ''' </summary>
    Friend Structure TLicense
        ''' <summary>
        ''' ReadLicense sets it to the slot's index. EvaluateLicenseString sets it only when the
        ''' detail section's index matches.
        ''' </summary>
        Friend LicIndex As Integer
        ''' <summary>
        ''' Nothing for tools without a license. TestLicense1 treats that as invalid, and the save
        ''' methods skip the slot.
        ''' </summary>
        Friend LicUID As String
        Friend LicName As String
        Friend LicShortName As String
        ''' <summary>
        ''' Highest version this tool is licensed for, compared by TestLicense1.
        ''' </summary>
        Friend LicSEVersion As Integer
        Friend LicenseCount As Integer
        ''' <summary>
        ''' Filled only by ReadLicense. CheckToolDateInterval compares these with the license-wide
        ''' dates.
        ''' </summary>
        Friend LicStartDate As Date
        Friend LicEndDate As Date
    End Structure
End Class
