Imports System.IO
Imports System.Reflection
Imports System.Xml
Imports System.Xml.Serialization

Namespace VALRETIA.Framework.Config

    ''' <summary>
    ''' Preference files of one application: a shared global file (GlobalFileName) and a per-user
    ''' file (PrivatePath\&lt;AppName&gt;.xml). Each file has the root element &lt;AppName&gt; and holds every
    ''' registered option object as its XmlSerializer element (named by its XmlRoot, else its type name).
    ''' Reading fills the registered objects in place; an option without an element keeps its values.
    ''' </summary>
    Public Class ProgramOptions

        Public Enum OptTypeGlobal
            XMLPrefsFile
        End Enum

        Public Enum OptTypePrivate
            XMLPrefsFile
        End Enum

        Private ReadOnly _AppName As String
        ''' <summary>
        ''' Holds the registered objects themselves, so reading changes values every holder of these
        ''' objects sees. List order is the element order WriteFile produces. The same object can be
        ''' added twice; it is then written twice and both copies are filled from the first matching
        ''' element.
        ''' </summary>
        Private ReadOnly _GlobalOptions As New List(Of Object)
        Private ReadOnly _PrivateOptions As New List(Of Object)
        ''' <summary>
        ''' Only InitializeGlobal sets this; the private read and write methods keep no error text
        ''' and report success only through PrivateInitialized.
        ''' </summary>
        Private _GlobalError As String = ""
        Private _GlobalInitialized As Boolean = False
        ''' <summary>
        ''' ReadUserChanges and SaveUserChanges overwrite this too, so it tells whether the last
        ''' private operation worked, not only the first one.
        ''' </summary>
        Private _PrivateInitialized As Boolean = False

        Public Property GlobalOptType As OptTypeGlobal = OptTypeGlobal.XMLPrefsFile
        Public Property PrivateOptType As OptTypePrivate = OptTypePrivate.XMLPrefsFile
        Public Property GlobalFileName As String = ""
        Public Property PrivatePath As String = ""

        Public Sub New(appName As String)
            _AppName = appName
        End Sub

        Public ReadOnly Property PrivateFileName As String
            Get
                ' With PrivatePath "Prefs" and AppName "Tool" this gives "Prefs\Tool.xml". An
                ' empty PrivatePath gives just "Tool.xml", relative to the current directory.
                Return Path.Combine(PrivatePath, _AppName & ".xml")
            End Get
        End Property

        ''' <summary>"" when the last global read or write worked, else its error text.</summary>
        Public ReadOnly Property GlobalError As String
            Get
                Return _GlobalError
            End Get
        End Property

        Public ReadOnly Property GlobalInitialized As Boolean
            Get
                Return _GlobalInitialized
            End Get
        End Property

        Public ReadOnly Property PrivateInitialized As Boolean
            Get
                Return _PrivateInitialized
            End Get
        End Property

        Public Sub AddGlobalOption(opt As Object)
            _GlobalOptions.Add(opt)
        End Sub

        Public Sub RemoveGlobalOption(opt As Object)
            ' Removes only the first entry equal to opt. An object that was never added is ignored
            ' without error.
            _GlobalOptions.Remove(opt)
        End Sub

        Public Sub AddPrivateOption(opt As Object)
            _PrivateOptions.Add(opt)
        End Sub

        Public Sub RemovePrivateOption(opt As Object)
            _PrivateOptions.Remove(opt)
        End Sub

        Public Function GetGlobalOptionByType(t As Type) As Object
            ' Matches the exact runtime type only, so an instance of a derived class is not found.
            ' Gives Nothing when no option matches.
            Return _GlobalOptions.Find(Function(o) o.GetType() Is t)
        End Function

        ''' <summary>
        ''' Reads the global file into the registered options. A missing file is an error, unless
        ''' createFile is set: then the file is written from the options.
        ''' </summary>
        Public Function InitializeGlobal(createFile As Boolean) As Boolean
            ' An empty GlobalFileName is never found, so with createFile the write fails inside
            ' WriteFile and ends up as error text rather than an exception.
            If File.Exists(GlobalFileName) Then
                _GlobalError = ReadFile(GlobalFileName, _GlobalOptions)
            ElseIf createFile Then
                _GlobalError = WriteFile(GlobalFileName, _GlobalOptions)
            Else
                _GlobalError = "File not found: " & GlobalFileName
            End If
            _GlobalInitialized = (_GlobalError = "")
            Return _GlobalInitialized
        End Function

        ''' <summary>Reads the private file, or creates it from the options when it is missing.</summary>
        Public Function InitializePrivate() As Boolean
            ' The file is created when it is missing, so the first run writes the options' current
            ' values as defaults.
            If File.Exists(PrivateFileName) Then
                _PrivateInitialized = (ReadFile(PrivateFileName, _PrivateOptions) = "")
            Else
                _PrivateInitialized = (WriteFile(PrivateFileName, _PrivateOptions) = "")
            End If
            Return _PrivateInitialized
        End Function

        Public Sub ReadUserChanges()
            ' A missing or broken file yields False here and leaves every option unchanged.
            _PrivateInitialized = (ReadFile(PrivateFileName, _PrivateOptions) = "")
        End Sub

        Public Sub SaveUserChanges()
            ' Rewrites the whole file from the options registered now, so elements of options that
            ' were removed or never added are dropped.
            _PrivateInitialized = (WriteFile(PrivateFileName, _PrivateOptions) = "")
        End Sub

        Private Shared Function ElementName(t As Type) As String
            ' A class Prefs marked XmlRoot("Preferences") is looked up as <Preferences>; without
            ' that attribute it is looked up as <Prefs>.
            Dim Root As XmlRootAttribute = CType(Attribute.GetCustomAttribute(t, GetType(XmlRootAttribute)), XmlRootAttribute)
            If Root Is Nothing OrElse Root.ElementName = "" Then Return t.Name
            Return Root.ElementName
        End Function

        Private Shared Function ReadFile(fileName As String, options As List(Of Object)) As String
            Try
                ' Load runs before any option is touched, so an unreadable file changes nothing. A
                ' failure later in the loop leaves the options before it updated and the ones
                ' after it unchanged.
                Dim Doc As XDocument = XDocument.Load(fileName)
                For Each Opt As Object In options
                    ' Only direct children of the root without a namespace match. The root's own
                    ' name is not checked, so a file written under another AppName is read if its
                    ' child element names fit.
                    Dim Elem As XElement = Doc.Root.Element(ElementName(Opt.GetType()))
                    If Elem IsNot Nothing Then
                        Using Reader As XmlReader = Elem.CreateReader()
                            ' XmlSerializer cannot fill an existing instance, so it builds a new
                            ' one and CopyValues moves its values across. This keeps the
                            ' registered object's identity.
                            CopyValues(New XmlSerializer(Opt.GetType()).Deserialize(Reader), Opt)
                        End Using
                    End If
                Next
                Return ""
            Catch ex As Exception
                Return ErrorText(fileName, ex)
            End Try
        End Function

        Private Function WriteFile(fileName As String, options As List(Of Object)) As String
            Try
                ' GetFullPath makes a bare file name absolute, so GetDirectoryName gets a real
                ' folder. CreateDirectory builds the whole chain and does nothing when it exists.
                Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(fileName)))
                ' An AppName that is not a valid XML name makes this throw, and the write ends as
                ' error text.
                Dim Doc As New XDocument(New XElement(_AppName))
                Dim NoNamespaces As New XmlSerializerNamespaces()
                ' Mapping the empty prefix to the empty namespace keeps the serializer from adding
                ' xmlns:xsi and xmlns:xsd to each option element.
                NoNamespaces.Add("", "")
                For Each Opt As Object In options
                    Dim Part As New XDocument()
                    Using Writer As XmlWriter = Part.CreateWriter()
                        Dim Ser As New XmlSerializer(Opt.GetType())
                        Ser.Serialize(Writer, Opt, NoNamespaces)
                    End Using
                    Doc.Root.Add(Part.Root)
                Next
                ' Saving comes after all options are serialized, so a failing option leaves the
                ' existing file untouched.
                Doc.Save(fileName)
                Return ""
            Catch ex As Exception
                Return ErrorText(fileName, ex)
            End Try
        End Function

        Private Shared Function ErrorText(fileName As String, ex As Exception) As String
            ' XmlSerializer puts the cause (element, line) into the inner exception.
            If ex.InnerException Is Nothing Then Return fileName & ": " & ex.Message
            ' Only one level of inner exception is added, after a blank.
            Return fileName & ": " & ex.Message & " " & ex.InnerException.Message
        End Function

        ''' <summary>Copies what XmlSerializer reads (public settable properties and fields) onto the registered object.</summary>
        Private Shared Sub CopyValues(source As Object, target As Object)
            ' Within an element, a child that is missing in the file gives the new instance's
            ' constructor default, not the registered object's old value. Only properties with a
            ' public setter and no index parameters are copied.
            For Each Prop As PropertyInfo In target.GetType().GetProperties(BindingFlags.Public Or BindingFlags.Instance)
                If Prop.GetSetMethod() IsNot Nothing AndAlso Prop.GetIndexParameters().Length = 0 AndAlso
                   Not Prop.IsDefined(GetType(XmlIgnoreAttribute), True) Then
                    ' Reference values such as lists are taken over from the new instance, so they
                    ' replace the old content rather than merge with it.
                    Prop.SetValue(target, Prop.GetValue(source, Nothing), Nothing)
                End If
            Next
            For Each Fld As FieldInfo In target.GetType().GetFields(BindingFlags.Public Or BindingFlags.Instance)
                ' IsInitOnly skips ReadOnly fields, which the assignment would reject.
                If Not Fld.IsInitOnly AndAlso Not Fld.IsDefined(GetType(XmlIgnoreAttribute), True) Then
                    Fld.SetValue(target, Fld.GetValue(source))
                End If
            Next
        End Sub

    End Class

End Namespace
