' 両方のテストが同じ HK_Client_Models.txt を読むので、一つのクラスにして順に走らせる
Public Class HK_Client_ModelsTests

    <Fact>
    Public Sub 発注者は出荷したファイルの47都道府県()
        Dim list = New HK_Client_Models().getdic発注者コンボ

        Assert.Equal(47, list.Count)
        Assert.Equal("神奈川県", list.Single(Function(c) c.県コード = 14).Content)
    End Sub

    <Fact>
    Public Sub 権限無しフォルダに書いた行を読む()
        Dim path = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HK_Client_Models.txt")
        Dim shipped = IO.File.ReadAllText(path)
        ' The shipped file must hold no 権限無しフォルダ line, or both this check and the Single below
        ' fail.
        Assert.Empty(New HK_Client_Models().get権限無しフォルダ)
        Try
            ' This is a four-field line with no レベル3; Finally writes the saved text back so that
            ' other reads see the shipped file.
            IO.File.AppendAllText(path, "権限無しフォルダ" & vbTab & "千葉" & vbTab & "社内" & vbTab & "農林水産部" & vbLf)

            Dim r = Assert.Single(New HK_Client_Models().get権限無しフォルダ)
            Assert.Equal({"千葉", "社内", "農林水産部", ""}, {r.県フォルダ, r.レベル1, r.レベル2, r.レベル3})
        Finally
            IO.File.WriteAllText(path, shipped)
        End Try
    End Sub

End Class
