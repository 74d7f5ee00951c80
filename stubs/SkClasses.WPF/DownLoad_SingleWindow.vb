' Stand-in for the maker's SkClasses.WPF download window: only the members HK.Client calls.

Namespace Global.SkClasses.WPF.Net

    ''' <summary>ダウンロードしたファイル</summary>
    Public Class DownLoadData
        Public Property destPath As String
    End Class

    ''' <summary>表示されるとファイルをフォルダにダウンロードし、ダウンロード完了を起こして閉じる小画面</summary>
    Public Class DownLoad_SingleWindow
        Inherits Window

        Public Event ダウンロード完了(sender As DownLoad_SingleWindow, result As Boolean, data As DownLoadData)

        Private ReadOnly _url As String
        Private ReadOnly _data As New DownLoadData

        Public Sub New(url As String, destDirectory As String)
            _url = url
            _data.destPath = IO.Path.Combine(destDirectory, IO.Path.GetFileName(New Uri(url).LocalPath))
            Title = "ダウンロード"
            Width = 400
            SizeToContent = SizeToContent.Height
            Content = New TextBlock With {.Text = IO.Path.GetFileName(_data.destPath) & " をダウンロードしています", .Margin = New Thickness(12)}
        End Sub

        Protected Overrides Sub OnContentRendered(e As EventArgs)
            MyBase.OnContentRendered(e)
            Dim client As New System.Net.WebClient
            AddHandler client.DownloadFileCompleted, Sub(s, a)
                                                         client.Dispose()
                                                         RaiseEvent ダウンロード完了(Me, a.Error Is Nothing AndAlso Not a.Cancelled, _data)
                                                         Close()
                                                     End Sub
            client.DownloadFileAsync(New Uri(_url), _data.destPath)
        End Sub

    End Class

End Namespace
