' Stand-in for the maker's SkClasses.WPF PDF viewer, a renderer: it draws no PDF, only a window per file
' that names the file and the page.

Namespace Global.SkClasses.WPF

    Public Class PDFViewerManeger

        Public Property PDFWindowTitle As String
        Public Property PDFWindowSubTitle As String

        ''' <summary>ファイルごとに画面を開く</summary>
        Public Sub ShowWebPDF_Sub(path As String, page As Integer, password As String, title As String)
            Dim w As New Window With {.Title = title & PDFWindowSubTitle, .Width = 600, .Height = 400, .Tag = Me,
                .Content = New TextBlock With {.Text = path & vbCrLf & "P" & page, .Margin = New Thickness(12)}}
            w.Show()
        End Sub

        ''' <summary>開いた画面を全て閉じる。失敗すれば er に理由</summary>
        Public Function CloseAllPDF(ByRef er As String) As Boolean
            Try
                For Each w In Application.Current.Windows.OfType(Of Window).Where(Function(x) x.Tag Is Me).ToList
                    w.Close()
                Next
                Return True
            Catch ex As Exception
                er = ex.Message
                Return False
            End Try
        End Function

    End Class

End Namespace
