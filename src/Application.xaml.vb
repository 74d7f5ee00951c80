''' <summary>
''' Builds a Search_Window from up to eight command-line arguments and shows it; on exit it calls
''' that window's DLSecuretyPDF_Dispose.
''' </summary>
Class Application

    Private _window As Search_Window

    ' 引数: 表示県コード(カンマ区切り) 発注者 部局 レベル3名称 prokubu test AcrobatReaderUse 社内
    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        ' Padding with eight empty strings makes any missing argument read as "", so its flag
        ' gives False and arg(4) gives Val("") = 0.
        Dim arg = e.Args.Concat(Enumerable.Repeat("", 8)).ToArray
        Dim lst表示県コード = (From s In arg(0).Split(","c) Where s <> "" Select CInt(s)).ToList
        Dim flag = Function(s As String) s <> "" AndAlso CBool(s)
        _window = New Search_Window(lst表示県コード, arg(1), arg(2), arg(3), CInt(Val(arg(4))), flag(arg(5)), flag(arg(6)), flag(arg(7)))
        _window.Show()
    End Sub

    Private Sub Application_Exit(sender As Object, e As ExitEventArgs) Handles Me.Exit
        _window.DLSecuretyPDF_Dispose()
    End Sub

End Class
