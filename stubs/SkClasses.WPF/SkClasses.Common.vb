' Stand-in for the maker's library SkClasses.Common: only the members HK.Client calls.

Namespace Global.SkClasses.Common.SkFile

    Public Class SkFile
        ''' <summary>テキストファイルを読む</summary>
        Public Sub Textfile_Input(path As String, ByRef text As String)
            text = IO.File.ReadAllText(path)
        End Sub
    End Class

End Namespace

Namespace Global.SkClasses.Common.SkLog

    ''' <summary>ファイルに1行ずつ書くログ</summary>
    Public Class SKFileLog
        Public Property strLogFile As String
        Public Property textEncoding As Text.Encoding = Text.Encoding.UTF8

        Public Sub Append(message As String, entryType As EventLogEntryType, id As Integer)
            IO.File.AppendAllText(strLogFile, String.Join(vbTab, Now.ToString("yyyy/MM/dd HH:mm:ss"), entryType, id, message) & vbCrLf, textEncoding)
        End Sub
    End Class

End Namespace

Namespace Global.SkClasses.Common.Diagnostics

    Public Class Process
        ''' <summary>親プロセスの名前(分からなければ空)</summary>
        Public Shared Function GetParentProcessName(pid As Integer) As String
            Try
                Dim name = System.Diagnostics.Process.GetProcessById(pid).ProcessName
                Using counter As New PerformanceCounter("Process", "Creating Process ID", name, True)
                    Return System.Diagnostics.Process.GetProcessById(CInt(counter.NextValue)).ProcessName
                End Using
            Catch ex As Exception
                Return ""
            End Try
        End Function
    End Class

End Namespace
