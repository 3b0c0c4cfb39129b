' Stand-in for Apowersoft.CommUtilities, the maker's common library, which can't be had here: only the
' members that CalnoLor calls. Its sign-in, purchase and account services are not rebuilt.
Namespace Global.Apowersoft.CommUtilities
    Public Class CommWindowInfo
        Public Handle As IntPtr
        Public Icon As Icon
    End Class

    Public Class CommUrlInfo
        Public Home, Order, Renew, Forum, FAQ, Support As String
    End Class

    Public Enum enumAppActivateType
        UseMiniblink
    End Enum

    Public Class CommAppInfo
        Public AppID, AppType, Version, Language As String
        Public ActivateType As enumAppActivateType
        Public UpdateVIPStatusInside As Boolean

        Public ReadOnly Property LocalizedName As String
            Get
                Return Lang.GetString(Language, AppID)
            End Get
        End Property
    End Class

    Public Class CommInfo
        Public Shared WindowInfo As CommWindowInfo
        Public Shared AppInfo As CommAppInfo
        Public Shared UrlInfo As CommUrlInfo

        Public Shared Sub Init(windowInfo As CommWindowInfo, appInfo As CommAppInfo, urlInfo As CommUrlInfo)
            CommInfo.WindowInfo = windowInfo
            CommInfo.AppInfo = appInfo
            CommInfo.UrlInfo = urlInfo
            Lang.CurrentLanguageName = appInfo.Language
        End Sub

        Public Shared Sub Dispose()
            WindowInfo = Nothing
            AppInfo = Nothing
            UrlInfo = Nothing
        End Sub
    End Class

    Public Class Lang
        Private Shared ReadOnly Strings As New Dictionary(Of String, Dictionary(Of String, String)) From {
            {"en", New Dictionary(Of String, String) From {{"ExitConfirm", "Do you want to exit CalnoLor?"}, {"CalnoLor", "CalnoLor"}}},
            {"zh", New Dictionary(Of String, String) From {{"ExitConfirm", "确定要退出 CalnoLor 吗？"}, {"CalnoLor", "CalnoLor 地图"}}}
        }

        Public Shared CurrentLanguageName As String = "en"

        Public Shared Function GetComm(key As String) As String
            Return GetString(CurrentLanguageName, key)
        End Function

        ' An unknown language falls back to "en"; an unknown key gives the key itself.
        Friend Shared Function GetString(langName As String, key As String) As String
            Dim table As Dictionary(Of String, String) = Nothing
            If langName Is Nothing OrElse Not Strings.TryGetValue(langName, table) Then table = Strings("en")
            Dim text As String = Nothing
            Return If(table.TryGetValue(key, text), text, key)
        End Function
    End Class

    Public Class DpiHelper
        ' Making the process DPI-aware is a Windows call with no counterpart here.
        Public Shared Sub SetDpiAware()
        End Sub

        Public Shared ReadOnly Property DpiScaleFactorX As Double
            Get
                Using g = Graphics.FromHwnd(IntPtr.Zero)
                    Return g.DpiX / 96
                End Using
            End Get
        End Property
    End Class

    Public Class Utils
        Public Shared Function RemoveInvalidChars(s As String) As String
            Return String.Concat(s.Where(Function(c) Not Path.GetInvalidFileNameChars().Contains(c)))
        End Function

        Public Shared Function GetJsonValueFromKey(json As Object, key As String, defaultValue As String) As String
            Dim value = JObject.Parse(json)(key)
            Return If(value Is Nothing OrElse value.Type = JTokenType.Null, defaultValue, value.ToString())
        End Function

        Public Shared Function GetTimestamp() As Long
            Return DateTimeOffset.UtcNow.ToUnixTimeSeconds()
        End Function

        ' The stream stays open: the image is saved later.
        Public Shared Function GetImageFromBase64(base64 As String) As Image
            Try
                Return Image.FromStream(New MemoryStream(Convert.FromBase64String(base64)))
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        Public Shared Function SerializeObjectToJsonString(obj As Object) As String
            Return Newtonsoft.Json.JsonConvert.SerializeObject(obj)
        End Function
    End Class

    ' Stand-in for the embedded Chromium view, a renderer not rebuilt here: a control that shows the
    ' current URL. InvokeFromPage, SetTitle and CreateNewView play the page's side.
    Public Class XChromeBrowser
        Public JavascriptInvokeHandler As Func(Of String, Object, Object)
        Public SuspendError As Boolean
        Public ReadOnly WebView As New Label With {.Dock = DockStyle.Fill, .Tag = Me}

        Public Event OnCreateNewView(sender As XChromeBrowser, url As String)
        Public Event OnTitleChanged(sender As XChromeBrowser, title As String)
        Public Event OnUrlNavigation(sender As XChromeBrowser, url As String)

        Public Sub LoadUrl(url As String)
            WebView.Text = url
            RaiseEvent OnUrlNavigation(Me, url)
        End Sub

        Public Shared Sub OpenNewWindow(url As String, handler As Func(Of String, Object, Object))
            Dim browser As New XChromeBrowser With {.JavascriptInvokeHandler = handler}
            Dim window As New Form()
            window.Controls.Add(browser.WebView)
            window.Show()
            browser.LoadUrl(url)
        End Sub

        Public Function InvokeFromPage(action As String, json As Object) As Object
            Return JavascriptInvokeHandler(action, json)
        End Function

        Public Sub SetTitle(title As String)
            RaiseEvent OnTitleChanged(Me, title)
        End Sub

        Public Sub CreateNewView(url As String)
            RaiseEvent OnCreateNewView(Me, url)
        End Sub
    End Class
End Namespace
