''' <summary>プログラムのリソース(Resources フォルダ)の画像</summary>
Public Class ResourceManager

    Public Function CreateBitmapSource(name As String) As BitmapSource
        ' The name is given without ".png", e.g. "x" loads Resources/x.png from the HK.Client
        ' assembly.
        Return New BitmapImage(New Uri("pack://application:,,,/HK.Client;component/Resources/" & name & ".png"))
    End Function

End Class
