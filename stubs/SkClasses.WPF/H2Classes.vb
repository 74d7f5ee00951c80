' Stand-in for the maker's library H2Classes: only the member HK.Client calls.

Namespace Global.H2Classes.ViewModel

    Public Class ViewModel_Path
        ''' <summary>製品区分ごとの利用者のデータフォルダ</summary>
        Public Function getOEM_Registry_Name_Folder(prokubu As Integer) As String
            Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "H2Classes", prokubu.ToString)
        End Function
    End Class

End Namespace
