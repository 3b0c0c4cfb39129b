' Hosts a maximized main window that embeds the web view of an XChromeBrowser, loads a fixed home
' page tagged with the app type, and answers script calls from the page with native actions. The
' constructor sets DPI awareness and initializes the shared CommInfo from the window, app and URL
' info builders, then keeps that info current on language changes. OnLoad creates the browser and
' wires its title, new-view and navigation events plus the script invoke handler, which new
' windows reuse. Closing asks for confirmation, saves an unscaled window size and disposes
' CommInfo.
Imports System.ComponentModel
Imports System.IO
Imports Apowersoft.CommUtilities
Imports Newtonsoft.Json.Linq
Imports Logger

Public Class frmMain
    ''' <summary>
    ''' Stays Nothing until OnLoad runs; OnUrlNavigation reloads pages through it.
    ''' </summary>
    Dim m_browser As XChromeBrowser = Nothing

    Private Function GetCommWindowInfo() As CommWindowInfo
        Return New CommWindowInfo With {
            .Handle = Me.Handle,
            .Icon = My.Resources.icon
        }
    End Function

    ''' <summary>
    ''' Values are read from Config on every call, so calling again after a language change picks up
    ''' the new language.
    ''' </summary>
    Private Function GetCommAppInfo() As CommAppInfo
        Return New CommAppInfo() With {
            .AppID = Config.AppInfo.ID,
            .AppType = Config.AppType,
            .Version = Config.AppVersion,
            .Language = Config.AppLanguage,
            .ActivateType = enumAppActivateType.UseMiniblink,
            .UpdateVIPStatusInside = True
            }
    End Function

    ''' <summary>
    ''' The store URL serves as both the order and the renew address.
    ''' </summary>
    Private Function GetCommUrlInfo() As CommUrlInfo
        Return New CommUrlInfo() With {.Home = Config.AppInfo.ProductUrl, .Order = Config.AppInfo.StoreUrl, .Renew = Config.AppInfo.StoreUrl, .Forum = Config.AppInfo.ForumUrl, .FAQ = Config.AppInfo.FAQUrl, .Support = Config.AppInfo.SupportUrl}
    End Function

    Public Sub New()
        InitializeComponent()
        ' DPI awareness is set before the scale factor is read; OnClosing later divides the window
        ' size by this captured scale.
        DpiHelper.SetDpiAware()
        Config.DpiScale = DpiHelper.DpiScaleFactorX
        Me.Icon = My.Resources.icon
        Me.MinimumSize = Config.MinimumSize
        WindowState = FormWindowState.Maximized

        Try
            CommInfo.Init(GetCommWindowInfo, GetCommAppInfo(), GetCommUrlInfo)
            ' Each language change sets the language name first, then rebuilds app and URL info
            ' and retitles the window with the new localized name.
            AddHandler Config.OnLanguageChanged, Sub(langName As String)
                                                     Lang.CurrentLanguageName = langName
                                                     CommInfo.AppInfo = GetCommAppInfo()
                                                     CommInfo.UrlInfo = GetCommUrlInfo()
                                                     Me.Text = CommInfo.AppInfo.LocalizedName
                                                 End Sub

            Text = CommInfo.AppInfo.LocalizedName
        Catch ex As Exception
            ' Failures are only logged, so the form still opens, possibly with a default title.
            Log.e(ex)
        End Try
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        Try
            m_browser = New XChromeBrowser()
            m_browser.JavascriptInvokeHandler = AddressOf JavascriptInvokeHandler
            m_browser.SuspendError = True

            AddHandler m_browser.OnCreateNewView, AddressOf OnCreateNewView
            AddHandler m_browser.OnTitleChanged, AddressOf OnTitleChanged
            AddHandler m_browser.OnUrlNavigation, AddressOf OnUrlNavigation

            Me.Controls.Add(m_browser.WebView)

            ' The query is added only when AppType is set, e.g. AppType "pro" appends
            ' "?apptype=pro".
            Dim homeUrl = "https://maps.example/my"

            If Not String.IsNullOrEmpty(Config.AppType) Then
                homeUrl += "?apptype=" & Config.AppType
            End If

            m_browser.LoadUrl(homeUrl)

        Catch ex As Exception
            Log.e(ex)
        End Try
    End Sub

    Protected Overrides Sub OnClosing(e As CancelEventArgs)
        MyBase.OnClosing(e)

        Try
            ' Yes hides the window, saves its size and disposes CommInfo; No sets Cancel so the
            ' form stays open.
            Dim ret = MsgBox(Lang.GetComm("ExitConfirm"), MsgBoxStyle.YesNo Or MsgBoxStyle.Question, CommInfo.AppInfo.LocalizedName)
            If ret = MsgBoxResult.Yes Then
                Me.Hide()
                ' Dividing by the scale stores the size in unscaled units: a 1920-pixel-wide
                ' window at scale 1.5 is saved as 1280.
                Config.WindowSize = New Drawing.Size(Me.Width / Config.DpiScale, Me.Height / Config.DpiScale)
                CommInfo.Dispose()
            Else
                e.Cancel = True
            End If
        Catch ex As Exception
            Log.e(ex)
        End Try
    End Sub

    Private Sub OnTitleChanged(sender As Object, title As String)
        Me.Text = title
    End Sub

    Private Sub OnCreateNewView(sender As XChromeBrowser, url As String)
        Try
            Dim newUri As New Uri(url)
            ' Only the exact "#external" fragment on an http or https address is sent outside the
            ' app.
            If Not String.IsNullOrEmpty(newUri.Fragment) AndAlso newUri.Fragment = "#external" AndAlso
                (newUri.Scheme = Uri.UriSchemeHttp OrElse newUri.Scheme = Uri.UriSchemeHttps) Then
                url = url.Replace(newUri.Fragment, "")
                If Not String.IsNullOrEmpty(newUri.Query) Then
                    If Not newUri.Query.Contains("apptype") Then
                        url &= "&apptype=" & Config.AppType
                    End If
                Else
                    url &= "?apptype=" & Config.AppType
                End If
                Process.Start(url)
                Return
            End If
        Catch ex As Exception
            ' A URL that cannot be parsed is logged and still opened in a new browser window
            ' below.
            Log.e(ex)
        End Try

        ' The new window gets the same invoke handler, so its script calls behave like the main
        ' window's.
        XChromeBrowser.OpenNewWindow(url, AddressOf JavascriptInvokeHandler)
    End Sub

    Private Sub OnUrlNavigation(sender As Object, url As String)

        'write login flag
        Dim login_flag = "action=mindmap-app-reload"
        ' The flag is appended only when it is missing, which keeps the reload from repeating on
        ' the reloaded URL.
        If url.Contains("unique_id=") AndAlso url.Contains("provider=weixin") AndAlso
            url.Contains("open_id=") AndAlso Not url.Contains(login_flag) Then
            url &= "&" & login_flag
            m_browser.LoadUrl(url)
            Return
        End If

    End Sub

    ''' <summary>
    ''' Returns a JSON string; result stays Nothing for a cancelled dialog, a file that is missing
    ''' after saving, "open-file" and any unknown action.
    ''' </summary>
    Private Function JavascriptInvokeHandler(action As String, json As Object) As Object
        Dim result
        Try
            Select Case action
                Case "save-as-image"
                    Dim title = Utils.RemoveInvalidChars(Utils.GetJsonValueFromKey(json, "title", ""))
                    ' An empty or fully stripped title falls back to the current timestamp.
                    If String.IsNullOrEmpty(title) Then title = Utils.GetTimestamp.ToString()

                    Dim base64 As String = Utils.GetJsonValueFromKey(json, "image", "")
                    If Not String.IsNullOrEmpty(base64) Then
                        Using img = Utils.GetImageFromBase64(base64)
                            If img IsNot Nothing Then
                                Using dlg As New SaveFileDialog()
                                    dlg.FileName = title
                                    dlg.Filter = "JPEG (*.jpg;*.jpeg)|*.jpg;*.jpeg|PNG (*.png)|*.png|BMP (*.bmp)|*.bmp|TIFF (*.tiff)|*.tiff"
                                    ' This Exit Select leaves the action Select, disposing the
                                    ' dialog and image on the way out.
                                    If dlg.ShowDialog() <> Windows.Forms.DialogResult.OK Then Exit Select

                                    ' FilterIndex is 1-based and follows the order of the filter
                                    ' string above.
                                    Select Case dlg.FilterIndex
                                        Case 1
                                            img.Save(dlg.FileName, Imaging.ImageFormat.Jpeg)
                                        Case 2
                                            img.Save(dlg.FileName, Imaging.ImageFormat.Png)
                                        Case 3
                                            img.Save(dlg.FileName, Imaging.ImageFormat.Bmp)
                                        Case 4
                                            img.Save(dlg.FileName, Imaging.ImageFormat.Tiff)
                                    End Select

                                    ' A status of 1 is reported only once the saved file is found
                                    ' on disk.
                                    If Not File.Exists(dlg.FileName) Then Exit Select
                                    result = New With {.status = 1, .filename = dlg.FileName}
                                End Using
                            Else
                                result = New With {.status = 0, .[error] = "Invalid base64"}
                            End If
                        End Using
                    Else
                        result = New With {.status = 0, .[error] = "Base64 is null"}
                    End If
                Case "open-file"
                    Dim filePath As String = Utils.GetJsonValueFromKey(json, "file", "")
                    ' Only an existing, rooted image path is opened with its default program;
                    ' anything else is ignored silently.
                    If IsImageFile(filePath) Then Process.Start(filePath)
            End Select

        Catch ex As Exception
            ' Any exception, including a failed save, is returned to the page inside the result
            ' object.
            result = New With {.exception = ex}
        End Try

        Return Utils.SerializeObjectToJsonString(result)
    End Function

    Private Function IsImageFile(filePath As String) As Boolean
        ' The extension check ignores case, so "C:\a\B.PNG" passes, while ".tif" and relative
        ' paths fail.
        If String.IsNullOrEmpty(filePath) OrElse Not Path.IsPathRooted(filePath) OrElse Not File.Exists(filePath) Then Return False
        Select Case Path.GetExtension(filePath).ToLowerInvariant()
            Case ".jpg", ".jpeg", ".png", ".bmp", ".tiff"
                Return True
        End Select
        Return False
    End Function
End Class
