Namespace Global.HK.Common

    ''' <summary>PDFをダウンロードしてページを開き、Disposeで開いた画面を閉じてダウンロードしたファイルを消す</summary>
    Public Class DownLoad_SecurityPDF
        Implements IDisposable

        ''' <summary>True: Acrobat Reader で開く、False: PDFViewerManegerで開く</summary>
        Public Property acrobatReaderUse As Boolean

        Private _viewer As SkClasses.WPF.PDFViewerManeger
        ''' <summary>
        ''' Every file that run writes is listed here so Dispose can delete it.
        ''' </summary>
        Private ReadOnly _downloaded As New List(Of String)

        Public Sub run(url As String, destDirectory As String, page As Integer, 金入り As Boolean)
            Dim destPath = IO.Path.Combine(destDirectory, IO.Path.GetFileName(New Uri(url).LocalPath))
            Using client As New Net.WebClient
                client.DownloadFile(url, destPath)
            End Using
            _downloaded.Add(destPath)

            If acrobatReaderUse Then
                ' Page 2 gives the arguments /A "page=2" "<destPath>"; the quotes keep a path with
                ' spaces as one argument.
                Process.Start("AcroRd32.exe", "/A ""page=" & page & """ """ & destPath & """")
            Else
                ' The viewer is created once and reused, so Dispose has only this one viewer to
                ' close.
                If _viewer Is Nothing Then _viewer = New SkClasses.WPF.PDFViewerManeger
                _viewer.PDFWindowTitle = IO.Path.GetFileName(destPath)
                _viewer.PDFWindowSubTitle = If(金入り, " - 金入り設計書", " - 発注図書")
                _viewer.ShowWebPDF_Sub(destPath, page, "", _viewer.PDFWindowTitle)
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Windows close before the deletes; the error text CloseAllPDF returns by reference is
            ' discarded.
            If _viewer IsNot Nothing Then _viewer.CloseAllPDF("")
            For Each path In _downloaded
                Try
                    IO.File.Delete(path)
                Catch ex As IO.IOException
                    ' PDFリーダーが開いたままのファイルは残る
                End Try
            Next
            _downloaded.Clear()
        End Sub

    End Class

End Namespace
