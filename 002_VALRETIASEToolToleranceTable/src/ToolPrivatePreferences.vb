''' <summary>
''' Holds the settings form's floating flag and its top and left position, defaulting to True, 1 and
''' 1, with component-model attributes that group and label them for a property grid. Save turns the
''' instance into an XML string with XmlSerializer, which needs the public parameterless
''' constructor. Load does not change the instance it is called on: it returns a new default object
''' for an empty string and otherwise a newly deserialized one, so callers must use its return
''' value. ShallowCopy is a member-wise clone, and as every field is a value type, the copy is
''' independent.
''' </summary>
Public Class ToolPrivatePreferences



    Sub New()

    End Sub
    Private _SettingsFormFloating As Boolean = True

    <System.ComponentModel.Category("Form1")> _
    <System.ComponentModel.Description("Form floating or bound")> _
    <System.ComponentModel.DisplayName("FormFloating")> _
    Public Property SettingsFormFloating() As Boolean
        Get
            Return _SettingsFormFloating
        End Get
        Set(ByVal value As Boolean)
            _SettingsFormFloating = value
        End Set
    End Property

    Private _SettingsFormTop As Integer = 1

    <System.ComponentModel.Category("Form1")> _
    <System.ComponentModel.Description("Form top position")> _
    <System.ComponentModel.DisplayName("FormTop")> _
    Public Property SettingsFormTop() As Integer
        Get
            Return _SettingsFormTop
        End Get
        Set(ByVal value As Integer)
            _SettingsFormTop = value
        End Set
    End Property

    Private _SettingsFormLeft As Integer = 1

    <System.ComponentModel.Category("Form1")> _
    <System.ComponentModel.Description("Form left position")> _
    <System.ComponentModel.DisplayName("FormLeft")> _
    Public Property SettingsFormLeft() As Integer
        Get
            Return _SettingsFormLeft
        End Get
        Set(ByVal value As Integer)
            _SettingsFormLeft = value
        End Set
    End Property

    Public Function ShallowCopy() As ToolPrivatePreferences
        Return DirectCast(MyBase.MemberwiseClone, ToolPrivatePreferences)
    End Function

    Public Function Save() As String
        Dim ser As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(GetType(ToolPrivatePreferences))
        Dim sWriter1 As New System.IO.StringWriter
        ser.Serialize(sWriter1, Me)
        sWriter1.Close()
        Return sWriter1.ToString
    End Function

    Public Function Load(ByVal serialString As String) As ToolPrivatePreferences
        Dim ser As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(GetType(ToolPrivatePreferences))
        If (serialString = "") Then
            Return New ToolPrivatePreferences
        Else
            Dim sReader As System.IO.StringReader = New System.IO.StringReader(serialString)
            Load = CType(ser.Deserialize(sReader), ToolPrivatePreferences)
            sReader.Close()
        End If
    End Function

End Class
