' Stand-in for the PDF index web service (WebService1.asmx) that HK.Client asks: it answers the four GET
' methods from the sample index sample/index.txt and serves the files under sample/PDF/ at /PDF/.
' Start: dotnet run --project stubs/WebService -- 8080
Imports System.Net

Module WebService1

    ' 索引の1行
    Private Class Document
        Public 発注者, 部局, 事務所, 工事名, 発注図書, 金入り設計書 As String
        Public 単価適用日 As Date
        Public 社内 As Boolean
        Public 発注図書ページ, 金入りページ, その他資料 As String()
    End Class

    Sub Main(args As String())
        Dim root = IO.Path.Combine(AppContext.BaseDirectory, "sample")
        Dim docs = (From line In IO.File.ReadAllLines(IO.Path.Combine(root, "index.txt"))
                    Where line <> "" AndAlso Not line.StartsWith("#")
                    Let f = line.Split(vbTab)
                    Select New Document With {.発注者 = f(0), .部局 = f(1), .事務所 = f(2),
                        .単価適用日 = Date.Parse(f(3), Globalization.CultureInfo.InvariantCulture), .社内 = Boolean.Parse(f(4)), .工事名 = f(5),
                        .発注図書 = f(6), .発注図書ページ = f(7).Split("|"c), .金入り設計書 = f(8), .金入りページ = f(9).Split("|"c),
                        .その他資料 = f(10).Split("|"c, StringSplitOptions.RemoveEmptyEntries)}).ToList

        Dim listener As New HttpListener
        listener.Prefixes.Add("http://localhost:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("WebService1 stand-in: http://localhost:" & args(0) & "/WebService1.asmx")
        Do
            Dim context = listener.GetContext()
            Try
                Answer(context, docs, root)
            Catch ex As Exception
                context.Response.StatusCode = 500
                Console.WriteLine(ex.Message)
            End Try
            context.Response.Close()
        Loop
    End Sub

    Private Sub Answer(context As HttpListenerContext, docs As List(Of Document), root As String)
        Dim path = Uri.UnescapeDataString(context.Request.Url.AbsolutePath)
        If path.StartsWith("/PDF/") Then
            Dim file = IO.Path.Combine(root, path.TrimStart("/"c))
            If IO.File.Exists(file) Then
                Send(context, IO.File.ReadAllBytes(file))
            Else
                context.Response.StatusCode = 404
            End If
            Return
        End If

        Dim q = Web.HttpUtility.ParseQueryString(context.Request.Url.Query, Text.Encoding.UTF8)
        Dim given = Function(value As String, param As String) String.IsNullOrEmpty(param) OrElse value = param
        Dim 発注者 = If(q("haccyuusya"), q("haccyusya"))
        Dim selected = docs.Where(Function(d) d.発注者 = 発注者 AndAlso given(d.部局, q("bukyoku")) AndAlso given(d.事務所, q("jimusyo")))
        If q("syanai") IsNot Nothing AndAlso Not Boolean.Parse(q("syanai")) Then selected = selected.Where(Function(d) Not d.社内)

        Select Case IO.Path.GetFileName(path)
            Case "GetHaccyuusya_Bukyoku"
                SendRows(context, "Row_Bukyoku", selected.Select(Function(d) d.部局).Distinct.Select(Function(b) {New XElement("部局名", b)}))
            Case "GetHaccyuusya_Bukyoku_Jimusyo"
                SendRows(context, "Row_Bukyoku", selected.Select(Function(d) d.事務所).Distinct.Select(Function(j) {New XElement("事務所名", j)}))
            Case "GetListFileProperty_Bukyoku_Jimusyo2"
                SendRows(context, "Row_FileProperty", selected.Select(Function(d) d.単価適用日).Distinct.OrderBy(Function(t) t).Select(
                         Function(t) {New XElement("単価適用日", t.ToString("yyyy/MM/dd")), New XElement("date単価適用日", t.ToString("yyyy-MM-dd"))}))
            Case "GetXmlDocument4"
                ' 1900-01-01 は期間の指定なし
                Dim start = Date.Parse(q("tankatekiyoubi_start")), [end] = Date.Parse(q("tankatekiyoubi_end"))
                selected = selected.Where(Function(d) (start = #1/1/1900# OrElse d.単価適用日 >= start) AndAlso ([end] = #1/1/1900# OrElse d.単価適用日 <= [end]))
                Dim word = If(q("searchWord"), "")
                Dim pdf = "http://" & context.Request.Url.Authority & "/PDF/"
                SendRows(context, "Row_PDFFile",
                    From d In selected
                    Let pages = HitPages(d.発注図書, d.発注図書ページ, word), pages金入 = HitPages(d.金入り設計書, d.金入りページ, word)
                    Where pages <> "" OrElse pages金入 <> ""
                    Let main = If(d.発注図書 <> "", d.発注図書, d.金入り設計書)
                    Select {New XElement("フルパス", main), New XElement("ファイル名", IO.Path.GetFileName(main)),
                        If(d.発注図書 <> "", New XElement("url", pdf & d.発注図書), Nothing),
                        If(d.金入り設計書 <> "", New XElement("url_金入", pdf & d.金入り設計書), Nothing),
                        If(pages <> "", New XElement("ページ番号", pages), Nothing),
                        If(pages金入 <> "", New XElement("ページ番号_金入", pages金入), Nothing),
                        If(d.その他資料.Length > 0, New XElement("フォルダ内ファイル", String.Join("|", d.その他資料.Select(Function(f) pdf & f))), Nothing),
                        New XElement("工事名", d.工事名), New XElement("単価適用日", d.単価適用日.ToString("yyyy/MM/dd")),
                        New XElement("社内", d.社内)})
            Case Else
                context.Response.StatusCode = 404
        End Select
    End Sub

    ' キーワードのあるページ(カンマ区切り)。キーワードが空なら1ページ目、ファイルが無ければ空
    Private Function HitPages(file As String, pageTexts As String(), word As String) As String
        If file = "" Then Return ""
        If word = "" Then Return "1"
        Return String.Join(",", Enumerable.Range(1, pageTexts.Length).Where(Function(p) pageTexts(p - 1).Contains(word)))
    End Function

    Private Sub SendRows(context As HttpListenerContext, rowName As String, rows As IEnumerable(Of XElement()))
        context.Response.ContentType = "text/xml; charset=utf-8"
        Send(context, Text.Encoding.UTF8.GetBytes(New XElement("ArrayOf" & rowName, rows.Select(Function(r) New XElement(rowName, r))).ToString))
    End Sub

    Private Sub Send(context As HttpListenerContext, bytes As Byte())
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
    End Sub

End Module
