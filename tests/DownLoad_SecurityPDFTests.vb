''' <summary>
''' Checks three things: run with acrobatReaderUse copies a file: URL into the destination folder,
''' it starts the first AcroRd32.exe on PATH with the page, and Dispose deletes the copy. A shell
''' script in the reader's place records its arguments, and Finally restores PATH and removes the
''' temp folder.
''' </summary>
Public Class DownLoad_SecurityPDFTests

    <Fact>
    Public Sub runはダウンロード先に置いたファイルをReaderでページを指定して開きDisposeで消す()
        Dim folder = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath, Guid.NewGuid.ToString("N"))).FullName
        Dim destDirectory = IO.Directory.CreateDirectory(IO.Path.Combine(folder, "dest")).FullName
        Dim pdf = IO.Path.Combine(folder, "発注図書.pdf")
        IO.File.WriteAllText(pdf, "%PDF-1.4")
        ' PATH の先頭に置く Acrobat Reader の代わり: 受け取った引数を書き残す
        Dim argsFile = IO.Path.Combine(folder, "args")
        Dim reader = IO.Path.Combine(folder, "AcroRd32.exe")
        IO.File.WriteAllText(reader, "#!/bin/sh" & vbLf & "echo ""$@"" > " & argsFile & vbLf)
        Process.Start("chmod", "+x " & reader).WaitForExit()
        Dim path = Environment.GetEnvironmentVariable("PATH")
        Environment.SetEnvironmentVariable("PATH", folder & IO.Path.PathSeparator & path)
        Try
            Dim DL_PDF As New HK.Common.DownLoad_SecurityPDF With {.acrobatReaderUse = True}
            DL_PDF.run(Uri.UnescapeDataString(New Uri(pdf).AbsoluteUri), destDirectory, 2, False)

            Dim downloaded = IO.Path.Combine(destDirectory, "発注図書.pdf")
            Assert.Equal("%PDF-1.4", IO.File.ReadAllText(downloaded))
            ' The script runs apart from run, so this waits up to 10 s until echo's trailing line
            ' feed shows that the write finished.
            Threading.SpinWait.SpinUntil(Function() IO.File.Exists(argsFile) AndAlso IO.File.ReadAllText(argsFile).EndsWith(vbLf), 10000)
            ' The shell strips run's quotes, leaving /A page=2 and the path.
            Assert.Equal("/A page=2 " & downloaded & vbLf, IO.File.ReadAllText(argsFile))

            DL_PDF.Dispose()
            Assert.False(IO.File.Exists(downloaded))
        Finally
            Environment.SetEnvironmentVariable("PATH", path)
            IO.Directory.Delete(folder, True)
        End Try
    End Sub

End Class
