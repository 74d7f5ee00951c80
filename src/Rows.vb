''' <summary>検索結果の1行(工事ごとの発注図書・金入り設計書とそのページ)</summary>
Public Class Row_PDFFile
    Public Property フルパス As String
    Public Property ファイル名 As String
    Public Property url As String
    Public Property url_金入 As String
    Public Property ページ番号 As String
    Public Property ページ番号_金入 As String
    Public Property フォルダ内ファイル As String
    Public Property 工事名 As String
    Public Property 単価適用日 As String
    Public Property 社内 As String
    Public Property index As Integer
    ''' <summary>
    ''' Starts True, so a row counts as permitted unless code sets it to False.
    ''' </summary>
    Public Property 権限 As Boolean = True
End Class

''' <summary>単価適用日の選択肢</summary>
Public Class Row_FileProperty
    Public Property 単価適用日 As String
    Public Property date単価適用日 As Date
End Class

''' <summary>発注者の部局・事務所</summary>
Public Class Row_Bukyoku
    Public Property 部局名 As String
    Public Property 事務所名 As String
End Class

''' <summary>発注者コンボの項目</summary>
Public Class 発注者コンボ
    ''' <summary>
    ''' HK_Client_Models fills this with CInt of the second tab field of a 発注者 line, and fills
    ''' Content with the third field.
    ''' </summary>
    Public Property 県コード As Integer
    Public Property Content As String
End Class

''' <summary>閲覧できないフォルダ(/PDF/に続くURLの先頭4項目)</summary>
Public Class 権限無しフォルダ
    Public Property 県フォルダ As String
    Public Property レベル1 As String
    Public Property レベル2 As String
    ''' <summary>
    ''' Comes from an optional fifth field; a line with only four fields gives "".
    ''' </summary>
    Public Property レベル3 As String
End Class
