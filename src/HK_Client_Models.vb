''' <summary>プログラムと一緒に置く HK_Client_Models.txt から発注者と権限無しフォルダを読む</summary>
Public Class HK_Client_Models

    Private Shared Function ReadLines(kind As String) As IEnumerable(Of String())
        Dim path = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HK_Client_Models.txt")
        ' Splits each line on tabs and keeps it when field 0 equals kind, e.g.
        ' "発注者<tab>14<tab>神奈川県"; the file is read again on every call.
        Return From line In IO.File.ReadAllLines(path) Let f = line.Split(vbTab) Where f(0) = kind Select f
    End Function

    Public Function getdic発注者コンボ() As List(Of 発注者コンボ)
        Return (From f In ReadLines("発注者") Select New 発注者コンボ With {.県コード = CInt(f(1)), .Content = f(2)}).ToList
    End Function

    Public Function get権限無しフォルダ() As List(Of 権限無しフォルダ)
        ' A line with fewer than four fields throws on f(3), while a missing fifth field gives "".
        Return (From f In ReadLines("権限無しフォルダ")
                Select New 権限無しフォルダ With {.県フォルダ = f(1), .レベル1 = f(2), .レベル2 = f(3), .レベル3 = If(f.Length > 4, f(4), "")}).ToList
    End Function

End Class
