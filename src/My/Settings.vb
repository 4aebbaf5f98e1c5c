''' <summary>
''' The user's settings behind My.Settings, kept in the user's configuration file and saved when
''' the program ends.
''' </summary>
Public NotInheritable Class Settings
    Inherits Configuration.ApplicationSettingsBase

    ''' <summary>
    ''' Synchronized wraps the single instance, so reads and writes from several threads are locked
    ''' against each other.
    ''' </summary>
    Public Shared ReadOnly Property [Default] As Settings = CType(Synchronized(New Settings()), Settings)

    <Configuration.UserScopedSetting(), Configuration.DefaultSettingValue("com")>
    Public Property Environment As String
        Get
            ' The indexer string must equal the property's name, because the base class finds the
            ' setting by that name.
            Return CStr(Me("Environment"))
        End Get
        Set(value As String)
            Me("Environment") = value
        End Set
    End Property

    <Configuration.UserScopedSetting(), Configuration.DefaultSettingValue("")>
    Public Property CodePartner As String
        Get
            Return CStr(Me("CodePartner"))
        End Get
        Set(value As String)
            Me("CodePartner") = value
        End Set
    End Property

    ''' <summary>
    ''' Empty by default, so without a language parameter Main_Load hands SetLang an empty code.
    ''' </summary>
    <Configuration.UserScopedSetting(), Configuration.DefaultSettingValue("")>
    Public Property CodeLanguage As String
        Get
            Return CStr(Me("CodeLanguage"))
        End Get
        Set(value As String)
            Me("CodeLanguage") = value
        End Set
    End Property
End Class
