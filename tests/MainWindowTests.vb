<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Each job of the main window, run from frmMain as the program opens it; the view's stand-in plays the page.
Public Class MainWindowTests
    Implements IDisposable

    ''' <summary>
    ''' A fresh random folder per test run keeps the real user settings untouched and starts every
    ''' run with no settings file.
    ''' </summary>
    Shared ReadOnly ConfigHome As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    ''' <summary>
    ''' The same relative path Config builds, because on Unix .NET takes ApplicationData from
    ''' XDG_CONFIG_HOME.
    ''' </summary>
    Shared ReadOnly SettingsFile As String = Path.Combine(ConfigHome, "CalnoLor", "settings.json")
    Const Png = "iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAIAAACQd1PeAAAADElEQVR4nGP4z8AAAAMBAQDJ/pLvAAAAAElFTkSuQmCC"

    ReadOnly Window As New frmMain()
    ReadOnly Browser As XChromeBrowser

    Shared Sub New()
        ' This must run before Config is first touched, since Config fixes its settings path once.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", ConfigHome)
    End Sub

    Sub New()
        Window.Show()
        ' The first control is the view's label, whose Tag holds the XChromeBrowser that owns it.
        Browser = Window.Controls(0).Tag
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        ' The list is copied first because disposing a form removes it from OpenForms during the
        ' loop.
        For Each form In Application.OpenForms.Cast(Of Form).ToList()
            form.Dispose()
        Next
    End Sub

    ' Answers the next dialog: fill may read or type into it, then the button named text is pressed.
    Shared Sub Answer(text As String, Optional fill As Action(Of Form) = Nothing)
        ' The timer ticks on the UI thread, so it fires inside the modal dialog's message loop.
        ' That is why Answer must be called before the call that opens the dialog.
        Dim timer As New Timer With {.Interval = 100, .Enabled = True}
        AddHandler timer.Tick,
            Sub()
                Dim button = Application.OpenForms.Cast(Of Form).SelectMany(Function(f) f.Controls.OfType(Of Button)).FirstOrDefault(Function(b) b.Text = text)
                If button Is Nothing Then Return
                ' Disposed before the click, so a later tick cannot press a button a second time.
                timer.Dispose()
                fill?.Invoke(button.FindForm())
                button.PerformClick()
            End Sub
    End Sub

    Function Invoke(action As String, json As String) As String
        Return Browser.InvokeFromPage(action, json)
    End Function

    <Fact>
    Sub StartShowsTheMyPage()
        Assert.Equal("CalnoLor", Window.Text)
        Assert.Equal("https://maps.example/my", Browser.WebView.Text)
        Config.AppType = "web"
        Dim second As New frmMain()
        second.Show()
        ' AppType is shared and is not saved, so it is reset here to keep later tests on the
        ' default URL.
        Config.AppType = ""
        Assert.Equal("https://maps.example/my?apptype=web", second.Controls(0).Text)
    End Sub

    <Fact>
    Sub LanguageChangeIsFollowedAndSaved()
        Config.AppLanguage = "zh"
        Try
            Assert.Equal("zh", Lang.CurrentLanguageName)
            Assert.Equal("CalnoLor 地图", Window.Text)
            Assert.Equal("https://maps.example/faq?lang=zh", CommInfo.UrlInfo.FAQ)
            Assert.Contains("""zh""", File.ReadAllText(SettingsFile))
        Finally
            ' Restoring "en" in Finally keeps a failed assertion from leaving the later tests in
            ' Chinese.
            Config.AppLanguage = "en"
        End Try
    End Sub

    <Fact>
    Sub ExitAsksThenSavesTheUnscaledSize()
        Answer("No")
        Window.Close()
        Assert.True(Window.Visible)

        Config.DpiScale = 2
        ' With DpiScale 2, a 2000 × 1400 window is expected to be saved as 1000 × 700.
        Dim expected As New Size(Window.Width / 2, Window.Height / 2)
        Answer("Yes")
        Window.Close()
        Assert.True(Window.IsDisposed)
        ' A null AppInfo shows that closing also ran CommInfo.Dispose.
        Assert.Null(CommInfo.AppInfo)
        Assert.Equal(expected, JObject.Parse(File.ReadAllText(SettingsFile))("WindowSize").ToObject(Of Size))
    End Sub

    <Fact>
    Sub PageTitleBecomesTheWindowTitle()
        Browser.SetTitle("Trip plan")
        Assert.Equal("Trip plan", Window.Text)
    End Sub

    <Theory>
    <InlineData("https://a.example/m#external", "https://a.example/m?apptype=web")>
    <InlineData("https://a.example/m?x=1#external", "https://a.example/m?x=1&apptype=web")>
    <InlineData("http://a.example/m?apptype=a#external", "http://a.example/m?apptype=a")>
    <InlineData("https://a.example/m#other", "https://a.example/m#other")>
    <InlineData("ftp://a.example/m#external", "ftp://a.example/m#external")>
    <InlineData("no url", "no url")>
    Sub NewViewOpensInANewWindowWithTheSameHandler(url As String, shown As String)
        Config.AppType = "web"
        Browser.CreateNewView(url)
        Config.AppType = ""
        ' The window opened for the new view is taken to be the last one in OpenForms.
        Dim view = Application.OpenForms.Cast(Of Form).Last().Controls(0)
        Assert.Equal(shown, view.Text)
        ' Equal replies from both views show that the new view got the same
        ' JavascriptInvokeHandler.
        Assert.Equal(Invoke("save-as-image", "{}"), CType(view.Tag, XChromeBrowser).InvokeFromPage("save-as-image", "{}"))
    End Sub

    <Fact>
    Sub LoginIsReloadedOnce()
        Dim loads = 0
        AddHandler Browser.OnUrlNavigation, Sub() loads += 1
        Browser.LoadUrl("https://maps.example/in?unique_id=1&provider=weixin&open_id=2")
        Assert.Equal("https://maps.example/in?unique_id=1&provider=weixin&open_id=2&action=mindmap-app-reload", Browser.WebView.Text)
        ' Two loads are expected, the original and one reload with the action appended. The qq
        ' case below expects no reload.
        Assert.Equal(2, loads)

        Browser.LoadUrl("https://maps.example/in?unique_id=1&provider=qq&open_id=2")
        Assert.Equal("https://maps.example/in?unique_id=1&provider=qq&open_id=2", Browser.WebView.Text)
    End Sub

    <Theory>
    <InlineData(1, &HFF)>
    <InlineData(2, &H89)>
    <InlineData(3, &H42)>
    <InlineData(4, &H49)>
    Sub SaveAsImageWritesTheChosenFormat(filter As Integer, firstByte As Integer)
        Dim name As String = Nothing
        Answer("Save",
            Sub(dialog)
                Dim boxes = dialog.Controls.OfType(Of ComboBox)().ToList()
                ' Read before being overwritten: the title "a/b" is expected to be offered as
                ' "ab", with the slash dropped.
                name = boxes(1).Text
                boxes(0).SelectedIndex = filter - 1
                ' Points the save into the temporary folder so nothing lands in the user's
                ' folders.
                boxes(1).Text = Path.Combine(ConfigHome, "map" & filter)
            End Sub)
        Dim reply = JObject.Parse(Invoke("save-as-image", "{""title"":""a/b"",""image"":""" & Png & """}"))
        Assert.Equal("ab", name)
        Assert.Equal(1, reply("status"))
        Assert.Equal(firstByte, File.ReadAllBytes(reply("filename")).First())
    End Sub

    <Fact>
    Sub SaveAsImageRefusesMissingOrBadImagesAndGivesNullOnCancel()
        Assert.Equal("{""status"":0,""error"":""Base64 is null""}", Invoke("save-as-image", "{""title"":""t""}"))
        ' The second call passes valid base64 that is not an image.
        Assert.Equal("{""status"":0,""error"":""Invalid base64""}", Invoke("save-as-image", "{""image"":""aGVsbG8=""}"))

        Dim name = ""
        Answer("Cancel", Sub(dialog) name = dialog.Controls.OfType(Of ComboBox)()(1).Text)
        ' Nothing is left of the title "//", so the offered name is expected to be the current
        ' Unix time, checked below to within the last minute.
        Assert.Equal("null", Invoke("save-as-image", "{""title"":""//"",""image"":""" & Png & """}"))
        Assert.InRange(CLng(name), DateTimeOffset.UtcNow.ToUnixTimeSeconds() - 60, DateTimeOffset.UtcNow.ToUnixTimeSeconds())
    End Sub

    <Fact>
    Sub OpenFileStartsOnlyExistingRootedImages()
        Dim image = Path.Combine(ConfigHome, "map.png"), text = Path.Combine(ConfigHome, "map.txt")
        File.WriteAllBytes(image, {0})
        File.WriteAllBytes(text, {0})
        ' With this working directory the relative "map.png" names an existing file, so its null
        ' reply shows that unrooted paths are refused even when they exist.
        Environment.CurrentDirectory = ConfigHome
        Assert.Contains("""exception""", Invoke("open-file", "{""file"":""" & image & """}"))
        For Each refused In {"map.png", Path.Combine(ConfigHome, "none.png"), text}
            Assert.Equal("null", Invoke("open-file", "{""file"":""" & refused & """}"))
        Next
    End Sub

    <Fact>
    Sub UnknownActionGivesNullAndBadJsonTheException()
        Assert.Equal("null", Invoke("rotate", "{}"))
        ' Malformed JSON is expected to come back as a reply holding an "exception" key rather
        ' than to throw.
        Assert.Contains("""exception""", Invoke("save-as-image", "{title"))
    End Sub
End Class
