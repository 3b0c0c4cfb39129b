''' <summary>
''' The program's settings. AppLanguage, AppType and WindowSize live in CalnoLor/settings.json in
''' the user's application-data folder; no file means the defaults.
''' </summary>
Public Class Config
    ''' <summary>
    ''' Resolved once, when Config is first used, under the ApplicationData folder, so anything that
    ''' redirects that folder (as the tests do through XDG_CONFIG_HOME) must happen before then.
    ''' </summary>
    Private Shared ReadOnly SettingsFile As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "CalnoLor", "settings.json")
    ''' <summary>
    ''' Read once, at the same time; afterwards this object is the only copy the class reads, and
    ''' Save writes it out whole.
    ''' </summary>
    Private Shared ReadOnly Settings As JObject = If(File.Exists(SettingsFile), JObject.Parse(File.ReadAllText(SettingsFile)), New JObject())

    Public Class AppInfo
        Public Const ID As String = "CalnoLor"

        Public Shared ReadOnly Property ProductUrl As String
            Get
                ' An empty page gives the site root followed directly by "?lang=" and the current
                ' language.
                Return PageUrl("")
            End Get
        End Property

        Public Shared ReadOnly Property StoreUrl As String
            Get
                Return PageUrl("pricing")
            End Get
        End Property

        Public Shared ReadOnly Property ForumUrl As String
            Get
                Return PageUrl("forum")
            End Get
        End Property

        Public Shared ReadOnly Property FAQUrl As String
            Get
                Return PageUrl("faq")
            End Get
        End Property

        Public Shared ReadOnly Property SupportUrl As String
            Get
                Return PageUrl("support")
            End Get
        End Property

        Private Shared Function PageUrl(page As String) As String
            ' AppLanguage is read on every call, so these URLs follow a language change without
            ' being rebuilt.
            Return "https://maps.example/" & page & "?lang=" & AppLanguage
        End Function
    End Class

    Public Shared Event OnLanguageChanged(langName As String)

    ''' <summary>
    ''' Assigning AppType changes only this field; nothing here writes it back to the settings file.
    ''' </summary>
    Public Shared AppType As String = If(Settings.Value(Of String)("AppType"), "")
    Public Shared ReadOnly AppVersion As String = GetType(Config).Assembly.GetName().Version.ToString()
    Public Shared DpiScale As Double = 1

    Public Shared ReadOnly Property MinimumSize As Size
        Get
            ' With DpiScale 1.5 this gives 1500 × 700 × 1.5 = 1500 × 1050.
            Return New Size(1000 * DpiScale, 700 * DpiScale)
        End Get
    End Property

    Public Shared Property AppLanguage As String
        Get
            Return If(Settings.Value(Of String)("AppLanguage"), "en")
        End Get
        Set(value As String)
            ' Comparing against the getter means setting "en" when no language is stored is also a
            ' no-op, so no file is written and no event is raised.
            If value = AppLanguage Then Return
            Settings("AppLanguage") = value
            Save()
            RaiseEvent OnLanguageChanged(value)
        End Set
    End Property

    Public Shared Property WindowSize As Size
        Get
            ' A missing key gives Size.Empty (0 × 0).
            Return If(Settings("WindowSize")?.ToObject(Of Size)(), Size.Empty)
        End Get
        Set(value As Size)
            Settings("WindowSize") = JToken.FromObject(value)
            Save()
        End Set
    End Property

    Private Shared Sub Save()
        ' The folder may not exist before the first save; CreateDirectory does nothing when it
        ' already exists.
        Directory.CreateDirectory(Path.GetDirectoryName(SettingsFile))
        File.WriteAllText(SettingsFile, Settings.ToString())
    End Sub
End Class
