Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Xml
Imports HK.Common
Imports SkClasses.WPF.Gakusyu

''' <summary>
''' Lets the user search a remote web service for document rows by 発注者, 部局, 事務所, a 単価適用日 range and a
''' search text, shows the hits in DataGrid1, and turns their page lists into hyperlinks that
''' download and open the files. The parameterised constructor sets the service domain, the 発注者
''' combo and the log. Each combo's SelectionChanged handler fetches the next list from the service,
''' and every path ends by refreshing the shared 単価適用日 list. Window_Loaded restores saved control
''' settings and the autocomplete history, then starts a one-second timer that compares the inputs
''' with 前回検索条件1 and highlights the search button when they differ. DataGrid1_LoadingRow records
''' each row in rowContainer, and DataGrid1_LayoutUpdated fills the hyperlink cells once per search
''' or sort, gated by _bln完了. Window_Closing saves the settings and closes any open PDF windows.
''' </summary>
Public Class Search_Window

    ''' <summary>
    ''' Folder holding the saved control settings. ControlConfigLoad sets it, and ControlConfigSave
    ''' recomputes it the same way if it is still Nothing.
    ''' </summary>
    Private _GakusyuPath As String
    ''' <summary>
    ''' The configuration list held by the manager used at load time; ControlConfigSave hands it to
    ''' a fresh manager so the save updates the entries that were loaded.
    ''' </summary>
    Private _ConfigSource As List(Of ControlPropertyConfig)
    ''' <summary>
    ''' A separate list of the default settings, captured before the saved settings file is read.
    ''' </summary>
    Private _defultConfigSource As List(Of ControlPropertyConfig)

    ''' <summary>
    ''' Called from Window_Loaded before the timer starts. The folder depends on _prokubu, so the
    ''' values the constructor stores must already be in place. Any exception is swallowed, which
    ''' leaves the controls as XAML and the constructor left them.
    ''' </summary>
    Private Sub ControlConfigLoad()
        Try
            '学修ファイル保存場所の初期化
            Dim VMP As New H2Classes.ViewModel.ViewModel_Path
            ' The folder is the one ViewModel_Path returns for _prokubu, followed by "ConfigData"
            ' and "HK.Client"; ControlConfigSave builds the same path.
            _GakusyuPath = System.IO.Path.Combine(VMP.getOEM_Registry_Name_Folder(_prokubu), "ConfigData", "HK.Client")

            Dim CCMan As New SkClasses.WPF.Gakusyu.ControlConfigManager
            ' Settings are filed under the window's Name, or its type name when Name is empty;
            ' ControlConfigSave uses the same expression so load and save address the same
            ' entries.
            Dim htName As String = If(String.IsNullOrEmpty(Me.Name), Me.GetType.Name, Me.Name)
            ' An empty sub-key, matching the one used when saving.
            Dim strkey As String = ""

            'デフォルト値だけを先に読み込む
            Dim defaultdata = CCMan.GetDefaultConfig(htName, strkey, _GakusyuPath, "")
            '読み込めない時は、デフォルト設定をとりあえず読み込む
            If defaultdata.Count = 0 Then
                'とりあえず読み込む
                CCMan.ConfigAdd(htName, strkey, Me)
                ' When no defaults are stored yet, the window's current control properties are
                ' registered and the manager's list becomes the default set.
                defaultdata = CCMan.configsorce
            Else
            End If
            ' ToList gives a list separate from the manager's own, so later changes to the
            ' manager's list do not change which entries this field holds.
            _defultConfigSource = defaultdata.ToList

            '学修ファイルを読み込む
            CCMan.Load(htName, strkey, _GakusyuPath, "")
            ' Applies the saved properties to the checkbox. If this checks it, the Checked handler
            ' sets DL_PDF.acrobatReaderUse to True. Window_Loaded runs afterwards and can still
            ' force the box on, but never off.
            CCMan.ControlPropertySet(htName, strkey, CheckBox_Readerで開く)

            '****************************************************************************************
            'AutocompleteSource
            Dim loadedTextStr As String = CCMan.GetConfigDataValue(htName, strkey, "AutoCompleteBox", "TextList", "")
            ' History is stored as one string joined with "[区切り]"; "abc[区切り]def" splits back into
            ' {"abc", "def"}. When nothing is stored, the empty list from the field initializer
            ' stays in place.
            If Not String.IsNullOrEmpty(loadedTextStr) Then
                Dim TextArr = Split(loadedTextStr, "[区切り]")
                Me._lstAutoCompleteText = TextArr.ToList
                TextBox_SearchText.ItemsSource = _lstAutoCompleteText
            End If
            ' The partial-match filter is set whether or not any history was loaded.
            TextBox_SearchText.ItemFilter = AddressOf TextBox_SearchText.Search_部分一致

            '****************************************************************************************
            _ConfigSource = CCMan.configsorce


        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Called from Window_Closing. It reuses _ConfigSource from ControlConfigLoad, so it depends on
    ''' that method having run. Exceptions are swallowed so that saving never blocks closing.
    ''' </summary>
    Private Sub ControlConfigSave()
        Try
            Dim htName As String = If(String.IsNullOrEmpty(Me.Name), Me.GetType.Name, Me.Name)
            Dim strkey As String = ""
            Dim cm As New SkClasses.WPF.Gakusyu.ControlConfigManager

            ' Giving the new manager the loaded list lets the ConfigUpdate calls overwrite
            ' existing entries instead of building a new set.
            cm.configsorce = _ConfigSource
            ' Records the window's own properties first, then the checkbox's, under the same name
            ' and key used by the load.
            cm.ConfigUpdate(htName, strkey, Me)
            cm.ConfigUpdate(htName, strkey, CheckBox_Readerで開く)

            '**************************************************
            'Auto Complete Save
            'Lstの中身をストリングにして保存
            'StringをXMLに保存した場合、内容に制御文字が含まれていると、制御文字もXMLに書き込まれる
            'デフォルトでは制御文字は書き込めないため、保存時にエラーになる
            Dim strAutoCompleteText As String = String.Join("[区切り]", Me._lstAutoCompleteText.Take(1000))
            ' Only the first 1000 history entries are joined and stored. New searches are inserted
            ' at index 0, so with 1001 entries the oldest one is dropped on save.
            cm.SetConfigDataValue(htName, strkey, "AutoCompleteBox", "TextList", strAutoCompleteText)
            '**************************************************
            '学修ファイルに保存するパスが初期化されていない場合
            If _GakusyuPath Is Nothing Then
                'PATHを初期化する
                Dim VMP As New H2Classes.ViewModel.ViewModel_Path
                ' Same path as ControlConfigLoad builds; this runs only when the load did not get
                ' far enough to set it.
                _GakusyuPath = System.IO.Path.Combine(VMP.getOEM_Registry_Name_Folder(_prokubu), "ConfigData", "HK.Client")
            End If
            If _GakusyuPath IsNot Nothing Then
                ' Writes the updated configuration to the settings folder.
                cm.SaveAfterLoad(htName, strkey, _GakusyuPath)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Designer constructor: only the XAML is built, so the fields keep their initial values
    ''' (_prokubu 0, _社内 False, _destDirectory "", the default service domain, and no log).
    ''' </summary>
    Public Sub New()

        ' この呼び出しは、デザイナーで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化処理を追加します。

    End Sub

    ''' <summary>
    ''' Search-text history, newest first. It is bound to TextBox_SearchText, replaced by the loaded
    ''' list in ControlConfigLoad, and grown by Button_Search_Click.
    ''' </summary>
    Dim _lstAutoCompleteText As New List(Of String)

    ''' <summary>
    ''' The directory that downloads are written to; the parameterised constructor points it at the
    ''' user's Internet cache folder.
    ''' </summary>
    Dim _destDirectory As String = "" 'ダウンロードディレクトリ
    Dim webServiceDomain As String = "www.pdf-search.example:81"
    ''' <summary>
    ''' The 部局 to select each time the 部局 list is refetched for a new 発注者.
    ''' </summary>
    Private _起動時発注者_部局 As String
    ''' <summary>
    ''' The 事務所名 to select each time the 事務所 list is refetched for a new 部局.
    ''' </summary>
    Private _起動時発注者_レベル3 As String
    ''' <summary>
    ''' Passed to ViewModel_Path to find the settings folder.
    ''' </summary>
    Private _prokubu As Integer
    ''' <summary>
    ''' When True, every URL opened from a 金入 or 金抜 link is appended to a text file named after the
    ''' assembly, in the application folder.
    ''' </summary>
    Private _ProTest As Boolean
    ''' <summary>
    ''' Sent as the syanai parameter in search and 単価適用日 queries.
    ''' </summary>
    Private _社内 As Boolean = False

    ''' <summary>
    ''' Stores the caller's options, builds the 発注者 combo and picks the log file. lst表示県コード limits
    ''' the 発注者 entries by 県コード, and an empty list keeps all of them.
    ''' </summary>
    Public Sub New(ByVal lst表示県コード As List(Of Integer), ByVal arg発注者 As String, ByVal arg発注者_部局 As String, ByVal arg発注者_レベル3名称 As String, ByVal argProkubu As Integer, ByVal argTest As Boolean, argAcrobatReaderUse As Boolean, arg社内 As Boolean)
        ' この呼び出しは、デザイナーで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化処理を追加します。
        _destDirectory = Environment.GetFolderPath(System.Environment.SpecialFolder.InternetCache)
        Try
            Dim skf As New SkClasses.Common.SkFile.SkFile
            Dim myPath = My.Application.Info.DirectoryPath
            ' When the override file exists, its trimmed text becomes the whole host:port part of
            ' every request URL. The field is emptied first so that Textfile_Input writes into a
            ' blank string.
            If IO.File.Exists(myPath & "\HK.Client.webServiceDomain.txt") Then
                webServiceDomain = ""
                skf.Textfile_Input(myPath & "\HK.Client.webServiceDomain.txt", webServiceDomain)
                webServiceDomain = webServiceDomain.Trim
            End If
            _起動時発注者_部局 = arg発注者_部局
            _起動時発注者_レベル3 = arg発注者_レベル3名称
            _prokubu = argProkubu
            _ProTest = argTest
            _社内 = arg社内
            ' DL_PDF is created by its field initializer, which runs before this body, so the flag
            ' can be set here.
            DL_PDF.acrobatReaderUse = argAcrobatReaderUse
            Dim HK_MODEL As New HK_Client_Models

            Dim dic発注者コンボ = HK_MODEL.getdic発注者コンボ
            Dim SourceListOfItem1 = From c In dic発注者コンボ Select c

            ' リストに件数がある場合、表示県フィルタ
            If lst表示県コード.Count > 0 Then
                ' Keeps only entries whose 県コード is in the caller's list.
                SourceListOfItem1 = SourceListOfItem1.Where(Function(c) lst表示県コード.Contains(c.県コード))
            End If

            Me.ComboBox_発注者.ItemsSource = SourceListOfItem1.ToList
            ' Content is both the displayed text and the SelectedValue, so assigning arg発注者 to
            ' SelectedValue selects the entry whose Content equals it.
            Me.ComboBox_発注者.DisplayMemberPath = "Content"
            Me.ComboBox_発注者.SelectedValuePath = "Content"
            ' An empty or "未指定" 発注者 selects the first entry instead.
            If String.IsNullOrEmpty(arg発注者) OrElse arg発注者 = "未指定" Then
                Me.ComboBox_発注者.SelectedIndex = 0
            Else
                Me.ComboBox_発注者.SelectedValue = arg発注者
            End If

            Dim ImageRes As New ResourceManager
            ' Both help images use the same bitmap resource.
            Me.Image_Help.Source = ImageRes.CreateBitmapSource("Help_32px")
            Me.Image_キーワードヘルプ.Source = ImageRes.CreateBitmapSource("Help_32px")


            ' Reuses the application-wide log stored under "filelog" when it is an SKFileLog;
            ' otherwise this is Nothing and a new log is made below.
            _mysklog = TryCast(System.Windows.Application.Current.Properties.Item("filelog"), SkClasses.Common.SkLog.SKFileLog)

            ' ********************************************************
            ' ログファイル名の設定
            Dim logFileName As String

            ' The log file prefix depends on the parent process: "CT" or "IH.Sekisan" (compared
            ' upper-case) give "CT" or "IH", and anything else gives "HK".
            Dim ParentProcessName = SkClasses.Common.Diagnostics.Process.GetParentProcessName(System.Diagnostics.Process.GetCurrentProcess().Id).ToUpper
            If (ParentProcessName = "CT".ToUpper) Then
                ' Weekday with vbSunday returns 1 for Sunday through 7 for Saturday, so under "CT"
                ' on a Wednesday the file is "CT4.log". The seven names repeat each week.
                logFileName = IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "CT" & Weekday(Today, vbSunday).ToString & ".log")
            ElseIf (ParentProcessName = "IH.Sekisan".ToUpper) Then
                logFileName = IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "IH" & Weekday(Today, vbSunday).ToString & ".log")
            Else
                logFileName = IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "HK" & Weekday(Today, vbSunday).ToString & ".log")
            End If

            ' ********************************************************
            ' まだログファイルを設定してないか、異なるログファイルが設定されている場合
            If _mysklog Is Nothing OrElse
        String.IsNullOrWhiteSpace(_mysklog.strLogFile) OrElse
        Not _mysklog.strLogFile.EndsWith(IO.Path.GetFileName(logFileName)) Then
                ' A new log replaces the shared one when there is none, its path is blank, or its
                ' file name differs from the one chosen above. Only the file name is compared,
                ' through EndsWith. The new log is kept only in this window's field.
                _mysklog = New SkClasses.Common.SkLog.SKFileLog
                With _mysklog
                    .strLogFile = logFileName
                    ' Log text is written as shift_jis, per the comment below.
                    .textEncoding = System.Text.Encoding.GetEncoding("shift_jis")
                    ' 互換性維持の為、一旦固定
                End With

            End If

        Catch ex As Exception
            ' A failure here is only shown. The window is still created with whatever was set
            ' before the exception.
            MessageBox.Show(ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' The log that Window_Closing writes to when closing fails.
    ''' </summary>
    Dim _mysklog As SkClasses.Common.SkLog.SKFileLog

    ''' <summary>
    ''' Replaced in Window_Loaded by a timer with an explicit priority; stopped and released in
    ''' Window_Closing.
    ''' </summary>
    Dim dispatcherTimer As New System.Windows.Threading.DispatcherTimer

    ''' <summary>
    ''' Runs once a second. When 入力条件差異判定 reports that the inputs still match the last search, the
    ''' button gets its plain background and the tooltip is hidden. Otherwise the button is
    ''' highlighted and the tooltip is shown.
    ''' </summary>
    Private Sub dispatcherTimer_Tick(sender As Object, e As EventArgs)
        Dim bc As System.Windows.Media.BrushConverter = New System.Windows.Media.BrushConverter()
        If 入力条件差異判定() Then
            Me.Button_Search.Background = bc.ConvertFrom("#FFDDDDDD")
            ToolTip_Button_Search.Visibility = Windows.Visibility.Collapsed
        Else
            Me.Button_Search.Background = bc.ConvertFrom("#FFD999")
            ToolTip_Button_Search.Visibility = Windows.Visibility.Visible
        End If
    End Sub

    ''' <summary>
    ''' Snapshot of the inputs used by the last completed search; 入力条件差異判定 compares the live
    ''' controls with it.
    ''' </summary>
    Private Class 前回検索条件
        Public Property 発注者 As String = ""
        Public Property 発注者_部局 As String = ""
        Public Property 発注者_事務所 As String = ""
        Public Property 単価適用日_開始 As String = ""
        Public Property 単価適用日_終了 As String = ""
        Public Property SearchText As String = ""
    End Class
    ''' <summary>
    ''' Starts with every field empty. After construction the 発注者 combo usually holds a non-empty
    ''' value, so the comparison fails and the button stays highlighted until the first search.
    ''' </summary>
    Dim 前回検索条件1 As New 前回検索条件

    ''' <summary>
    ''' Returns True only when every current input equals the snapshot, and False at the first
    ''' difference. VB string comparison treats Nothing and "" as equal, so an unselected combo
    ''' matches an empty snapshot value.
    ''' </summary>
    Private Function 入力条件差異判定() As Boolean

        If 前回検索条件1.発注者 <> Me.ComboBox_発注者.SelectedValue Then Return False
        If 前回検索条件1.発注者_部局 <> Me.ComboBox_発注者_部局.SelectedValue Then Return False
        If 前回検索条件1.発注者_事務所 <> Me.ComboBox_発注者_事務所.SelectedValue Then Return False

        ' No SelectedValuePath is set for the date combos, so SelectedValue is the
        ' Row_FileProperty itself and its 単価適用日 string is what gets compared.
        Dim row開始 As Row_FileProperty = TryCast(ComboBox_単価適用日_開始.SelectedValue, Row_FileProperty)
        Dim s単価適用日from As String = Nothing
        If row開始 IsNot Nothing Then
            s単価適用日from = row開始.単価適用日
        End If
        If 前回検索条件1.単価適用日_開始 <> s単価適用日from Then Return False

        Dim row終了 As Row_FileProperty = TryCast(ComboBox_単価適用日_終了.SelectedValue, Row_FileProperty)
        Dim s単価適用日toEnd As String = Nothing
        If row終了 IsNot Nothing Then
            s単価適用日toEnd = row終了.単価適用日
        End If
        If 前回検索条件1.単価適用日_終了 <> s単価適用日toEnd Then Return False

        ' Both sides are trimmed, so adding or removing spaces at the ends does not count as a
        ' change.
        If 前回検索条件1.SearchText.Trim <> TextBox_SearchText.Text.Trim Then Return False

        Return True
    End Function
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)

        ' Settings are restored before the checkbox is forced on, so a True flag from the
        ' constructor overrides a saved unchecked state.
        Me.ControlConfigLoad()

        If DL_PDF.acrobatReaderUse Then
            CheckBox_Readerで開く.IsChecked = True
        End If
        ' A fresh timer at Normal priority with a one-second interval drives dispatcherTimer_Tick
        ' on the UI thread.
        dispatcherTimer = New System.Windows.Threading.DispatcherTimer(System.Windows.Threading.DispatcherPriority.Normal)
        dispatcherTimer.Interval = New TimeSpan(0, 0, 1)
        AddHandler dispatcherTimer.Tick, AddressOf dispatcherTimer_Tick
        dispatcherTimer.Start()

    End Sub

    Dim _bln検索中 As Boolean = False
    ''' <summary>
    ''' Runs a search: it reads the inputs, streams rows from the service, marks rows whose folder
    ''' is in the no-permission list, binds them newest first, updates the history and stores the
    ''' snapshot. It is also called from the Enter handlers with placeholder arguments.
    ''' </summary>
    Private Sub Button_Search_Click(sender As Object, e As RoutedEventArgs) Handles Button_Search.Click
        Try
            'ALTERやF4が効かなくなるので戻す
            Me.Cursor = Cursors.Wait
            _bln検索中 = True

            ' The trimmed text is written back to the box, so the request, the history entry and
            ' the snapshot all use the same string.
            Me.TextBox_SearchText.Text = Me.TextBox_SearchText.Text.Trim
            Dim list検索結果 As New List(Of Row_PDFFile)

            ' 1900-01-01 is passed when no start date is chosen, including when the blank first
            ' row is selected.
            Dim datetime単価適用日from = #1/1/1900#

            Dim row開始 As Row_FileProperty = TryCast(ComboBox_単価適用日_開始.SelectedItem, Row_FileProperty)
            ' The blank row added at the top of the date list has an empty 単価適用日, so it takes the
            ' default date.
            If row開始 Is Nothing OrElse String.IsNullOrEmpty(row開始.単価適用日) Then
            Else
                datetime単価適用日from = row開始.date単価適用日
            End If

            Dim datetime単価適用日toEnd As Date = #1/1/1900#

            Dim row終了 As Row_FileProperty = TryCast(ComboBox_単価適用日_終了.SelectedItem, Row_FileProperty)
            If row終了 Is Nothing OrElse String.IsNullOrEmpty(row終了.単価適用日) Then
            Else
                datetime単価適用日toEnd = row終了.date単価適用日
            End If

            Dim spName県 As String = ""
            ' Without a 発注者 the search stops here; Finally still restores the cursor.
            If ComboBox_発注者.SelectedItem Is Nothing Then
                MessageBox.Show("「発注者」を指定してください。")
                Exit Sub
            End If
            ' SelectedItem is read late-bound; its Content is the 発注者 name sent as haccyusya.
            spName県 = ComboBox_発注者.SelectedItem.Content

            Dim spName支所 As String = ""
            If ComboBox_発注者_部局.SelectedItem IsNot Nothing Then
                spName支所 = ComboBox_発注者_部局.SelectedItem.部局名
            End If


            Dim spName事務所 As String = ""
            If ComboBox_発注者_事務所.SelectedItem IsNot Nothing Then
                spName事務所 = ComboBox_発注者_事務所.SelectedItem.事務所名
            End If


            ' The search word is escaped with Uri.EscapeDataString. The names, the dates (in their
            ' default string form) and _社内 ("True" or "False") are appended as they are.
            Using reader As XmlReader = XmlReader.Create("http://" & webServiceDomain & "/WebService1.asmx/GetXmlDocument4?searchWord=" & Uri.EscapeDataString(Me.TextBox_SearchText.Text) & "&haccyusya=" & spName県 & "&bukyoku=" & spName支所 & "&jimusyo=" & spName事務所 & "&tankatekiyoubi_start=" & datetime単価適用日from & "&tankatekiyoubi_end=" & datetime単価適用日toEnd & "&syanai=" & _社内)
                ' Moves the reader to the first Row_PDFFile element; the loop then reads element
                ' by element from there.
                reader.ReadToFollowing("Row_PDFFile")
                Dim row As New Row_PDFFile
                Dim I As Integer = 0
                ' Becomes True once a 社内 element has been read for the current row; only then does
                ' an end tag close the row.
                Dim bln社内フィルターOK As Boolean = False
                Do While (reader.Read())
                    Select Case reader.NodeType
                        Case XmlNodeType.Element
                            Select Case reader.LocalName
                                ' Each known child element's text goes into the matching property
                                ' of the current row; unknown elements are ignored.
                                Case "フルパス"
                                    row.フルパス = reader.ReadString
                                Case "ファイル名"
                                    row.ファイル名 = reader.ReadString
                                Case "url"
                                    row.url = reader.ReadString
                                Case "url_金入"
                                    row.url_金入 = reader.ReadString
                                Case "ページ番号"
                                    row.ページ番号 = reader.ReadString
                                Case "ページ番号_金入"
                                    row.ページ番号_金入 = reader.ReadString
                                Case "フォルダ内ファイル"
                                    row.フォルダ内ファイル = reader.ReadString
                                Case "工事名"
                                    row.工事名 = reader.ReadString
                                Case "単価適用日"
                                    row.単価適用日 = reader.ReadString
                                Case "社内"
                                    row.社内 = reader.ReadString
                                    bln社内フィルターOK = True
                            End Select
                        Case XmlNodeType.EndElement
                            ' A row is finished at the first end tag read after its 社内 element.
                            ' Rows without a ファイル名 are dropped, and index counts only the kept
                            ' rows, so three kept rows get 0, 1 and 2 even if one in between was
                            ' dropped.
                            If bln社内フィルターOK Then
                                If Not String.IsNullOrEmpty(row.ファイル名) Then
                                    row.index = I
                                    list検索結果.Add(row)
                                    I += 1
                                End If
                                row = New Row_PDFFile
                                bln社内フィルターOK = False
                            End If
                    End Select
                Loop

            End Using

            '閲覧できない権限のリストを取得する
            Dim list権限無しフォルダ As New List(Of 権限無しフォルダ)
            ' The list of folders without viewing permission is fetched only when there is at
            ' least one hit.
            If list検索結果.Count > 0 Then
                Dim HK_MODEL As New HK_Client_Models
                list権限無しフォルダ = HK_MODEL.get権限無しフォルダ
            End If
            For Each r As Row_PDFFile In list検索結果
                If r Is Nothing Then
                    Continue For
                End If
                '権限の反映
                Dim url As String = ""
                ' url is preferred and url_金入 is the fallback; a row with neither keeps its 権限
                ' value unchanged.
                If r.url Is Nothing Then
                    If r.url_金入 Is Nothing Then
                        Continue For
                    Else
                        url = r.url_金入
                    End If
                Else
                    url = r.url
                End If


                If String.IsNullOrEmpty(url) Then
                    Continue For
                End If

                url = url.Replace("http://" & webServiceDomain & "/PDF/", "")

                Dim aryURL As String() = Split(url, "/")
                ' PDF/に続く、
                ' 伝達情報（千葉）/以降の４項目を判定
                ' 千葉/一般　あるいは 千葉/社内/一般と最大6項目
                If (aryURL.Length > 3) Then

                    For Each r取得権限 As 権限無しフォルダ In list権限無しフォルダ
                        Select Case True
                            ' An entry with an empty レベル3 blocks the whole レベル2 folder; otherwise
                            ' the fourth path part must also equal レベル3. A match sets 権限 to False,
                            ' and rows that match no entry keep the value they already had.
                            Case aryURL(0) = r取得権限.県フォルダ AndAlso
                         aryURL(1) = r取得権限.レベル1 AndAlso
                         aryURL(2) = r取得権限.レベル2 AndAlso
                         String.IsNullOrEmpty(r取得権限.レベル3)
                                r.権限 = False

                            Case aryURL(0) = r取得権限.県フォルダ AndAlso
                         aryURL(1) = r取得権限.レベル1 AndAlso
                         aryURL(2) = r取得権限.レベル2 AndAlso
                         aryURL(3) = r取得権限.レベル3
                                r.権限 = False

                        End Select

                    Next
                End If
            Next

            ' Bound newest first by ordering on the 単価適用日 string in descending order.
            DataGrid1.ItemsSource = list検索結果.OrderByDescending(Function(a) a.単価適用日)

            ' Clearing the flag lets DataGrid1_LayoutUpdated build the hyperlink cells for the new
            ' rows.
            _bln完了 = False
            ' Deferred to Loaded priority so that the sort arrow is set on column 1 once the grid
            ' has regenerated, matching the descending order above.
            Me.Dispatcher.BeginInvoke(New Action(Sub()
                                                     DataGrid1.Columns(1).SortDirection = System.ComponentModel.ListSortDirection.Descending
                                                 End Sub), System.Windows.Threading.DispatcherPriority.Loaded)

            ' Only a search that returned rows adds its text to the history, and only when no
            ' entry equals it exactly.
            If list検索結果.Count > 0 Then
                Dim blnSet = False
                For Each str As String In Me._lstAutoCompleteText

                    If str = Me.TextBox_SearchText.Text Then
                        blnSet = True
                        Exit For
                    End If
                Next

                If blnSet = False Then
                    ' The newest text goes to the front, which is also the part kept by the
                    ' 1000-entry limit on save.
                    Me._lstAutoCompleteText.Insert(0, TextBox_SearchText.Text)
                    ' The source is cleared and then set again because the same List instance is
                    ' reused; reassigning it alone may not refresh the control.
                    TextBox_SearchText.ItemsSource = Nothing
                    TextBox_SearchText.ItemsSource = Me._lstAutoCompleteText
                End If

                Label_検索結果はありません.Visibility = Windows.Visibility.Collapsed
            Else
                ' An empty result shows the "no results" label.
                Label_検索結果はありません.Visibility = Windows.Visibility.Visible
            End If

            前回検索条件1.発注者 = Me.ComboBox_発注者.SelectedValue
            前回検索条件1.発注者_部局 = Me.ComboBox_発注者_部局.SelectedValue
            前回検索条件1.発注者_事務所 = Me.ComboBox_発注者_事務所.SelectedValue

            ' The snapshot is taken with the same SelectedValue and TryCast logic that 入力条件差異判定
            ' uses, so an unchanged form compares equal.
            Dim row_単価適用日_開始 As Row_FileProperty = TryCast(Me.ComboBox_単価適用日_開始.SelectedValue, Row_FileProperty)
            If row_単価適用日_開始 Is Nothing Then
                前回検索条件1.単価適用日_開始 = Nothing
            Else
                前回検索条件1.単価適用日_開始 = row_単価適用日_開始.単価適用日
            End If

            Dim row_単価適用日_終了 As Row_FileProperty = TryCast(Me.ComboBox_単価適用日_終了.SelectedValue, Row_FileProperty)
            If row_単価適用日_終了 Is Nothing Then
                前回検索条件1.単価適用日_終了 = Nothing
            Else
                前回検索条件1.単価適用日_終了 = row_単価適用日_終了.単価適用日
            End If

            前回検索条件1.SearchText = TextBox_SearchText.Text.Trim


            'ALTERやF4が効かなくなるので戻す
            Me.Cursor = Nothing


        Catch ex As Exception
            ' Shows the full exception text, including network or XML errors from the request.
            MessageBox.Show(ex.ToString)
        Finally
            'ALTERやF4が効かなくなるので戻す
            Me.Cursor = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Maps a row index to its DataGridRow. DataGrid1_LoadingRow fills it, and Button展開_Click and
    ''' DataGrid1_LayoutUpdated read it; a reused index overwrites the earlier entry.
    ''' </summary>
    Dim rowContainer As New Dictionary(Of Integer, DataGridRow)
    ''' <summary>
    ''' Opens the 金入 and 金抜 files. Its acrobatReaderUse flag follows the checkbox, and
    ''' DLSecuretyPDF_Dispose disposes it.
    ''' </summary>
    Dim DL_PDF As New HK.Common.DownLoad_SecurityPDF

    ''' <summary>
    ''' Adds one label per comma-separated entry of argページ番号, each holding a hyperlink with the page
    ''' in its Tag. For "3,5,x" the labels read "P3" (Tag 3), "P5" (Tag 5) and "x" (Tag 1), because
    ''' a failed TryParse leaves 0, which becomes 1. An entry of "0" is shown as "P0" with Tag 1.
    ''' The function returns True in every case.
    ''' </summary>
    Private Function addWrapPanel内Hyperlink(追加対象WrapPanel As WrapPanel, argページ番号 As String, argFileURL As String, arg金入_金抜 As String, 権限 As Boolean) As Boolean
        Try
            Dim aryPage() As String = argページ番号.Split(",")
            For Each s As String In aryPage
                Dim label As New Label
                Dim Page As Integer = 1

                Dim str表示 As String = ""
                If Integer.TryParse(s, Page) Then
                    str表示 = "P" & s
                Else
                    str表示 = s
                End If
                If Page = 0 Then
                    Page = 1
                End If
                Dim Run As New Documents.Run(str表示)
                Run.FontSize = 13
                Dim Hyperlink As New Hyperlink(Run)

                ' Links ending in .pdf, in any letter case, go to the 金入 or 金抜 handler depending
                ' on arg金入_金抜, and any other value of it attaches no handler. All other links open
                ' through the その他 handler.
                If argFileURL.EndsWith(".pdf", StringComparison.CurrentCultureIgnoreCase) _
            Then

                    Select Case arg金入_金抜
                        Case "金入"
                            AddHandler Hyperlink.Click, AddressOf Hyperlink_金入り設計書_Click
                        Case "金抜"
                            AddHandler Hyperlink.Click, AddressOf Hyperlink_発注図書Click
                    End Select
                Else
                    '本当はその他資料参照のhyperlinkを作成する
                    AddHandler Hyperlink.Click, AddressOf Hyperlink_その他の資料_Click
                End If
                ' A string that is not a valid absolute URI throws here; the catch shows the error
                ' and the remaining pages are not added.
                Hyperlink.NavigateUri = New Uri(argFileURL)
                ' The click handlers read this Tag back as the page to open.
                Hyperlink.Tag = Page

                label.Content = Hyperlink
                label.Margin = New Thickness(1, 0, 0, 0)
                label.Padding = New Thickness(1)
                追加対象WrapPanel.Children.Add(label)
            Next
        Catch ex As Exception
            System.Windows.MessageBox.Show(ex.ToString)
        End Try

        Return True
    End Function



    ''' <summary>
    ''' Toggles the first StackPanel in the first-column cell of the selected row and switches the
    ''' sender's caption between "展開" and "閉じる". The row is looked up by SelectedIndex in
    ''' rowContainer, so a row that has not been loaded raises an error, which is shown.
    ''' </summary>
    Private Sub Button展開_Click(sender As Object, e As RoutedEventArgs)
        Try

            Dim element As FrameworkElement = DataGrid1.Columns(0).GetCellContent(rowContainer.Item(DataGrid1.SelectedIndex))

            If element Is Nothing Then
                Exit Sub
            End If

            '工事名Grid
            Dim GridX As Grid = GetElement(Of Grid)(element)

            For Each xGridChild In GridX.Children
                If TypeOf xGridChild Is StackPanel Then
                    Dim stackPanelX As StackPanel = DirectCast(xGridChild, StackPanel)

                    If sender.Content = "展開" Then
                        sender.Content = "閉じる"
                        stackPanelX.Visibility = Windows.Visibility.Visible
                    Else
                        sender.Content = "展開"
                        stackPanelX.Visibility = Windows.Visibility.Collapsed
                    End If

                    Exit For
                End If
            Next xGridChild
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
        End Try
    End Sub

    Private Sub DataGrid1_LoadingRow(sender As Object, e As DataGridRowEventArgs)
        Try
            ' Row headers are 1-based: the row with index 0 shows "1".
            e.Row.Header = (e.Row.GetIndex + 1).ToString
            rowContainer(e.Row.GetIndex) = e.Row

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Depth-first search that returns reference itself when it is a T, otherwise the first T found
    ''' among its descendants in child order, or Nothing.
    ''' </summary>
    Private Shared Function GetElement(Of T As FrameworkElement)(ByVal reference As DependencyObject) As T
        If TypeOf reference Is T Then
            Return DirectCast(reference, T)
        End If

        Dim result As T = Nothing
        Dim maxidx As Integer = VisualTreeHelper.GetChildrenCount(reference)

        Dim idx As Integer = 0
        Do While idx < maxidx
            result = GetChildElement(Of T)(reference, idx)
            If result IsNot Nothing Then
                Exit Do
            End If
            idx += 1
        Loop
        Return result
    End Function
    ''' <summary>
    ''' Returns the child at childIdx if it is a T; otherwise searches that child's subtree
    ''' depth-first.
    ''' </summary>
    Private Shared Function GetChildElement(Of T As FrameworkElement)(ByVal reference As DependencyObject, ByVal childIdx As Integer) As T
        Dim child As DependencyObject = VisualTreeHelper.GetChild(reference, childIdx)
        If child Is Nothing Then
            Return Nothing
        End If

        If TypeOf child Is T Then
            Return DirectCast(child, T)
        End If

        Dim result As T = Nothing
        Dim limit As Integer = VisualTreeHelper.GetChildrenCount(child)

        Dim idx As Integer = 0
        Do While idx < limit
            result = GetChildElement(Of T)(child, idx)
            If result IsNot Nothing Then
                Exit Do
            End If
            idx += 1
        Loop
        Return result
    End Function


    ''' <summary>
    ''' Opens a 金入 file: the link colour is changed to mark it as visited, the URL is unescaped, the
    ''' Tag gives the page (1 if it does not parse), and DL_PDF.run is called with True as its last
    ''' argument.
    ''' </summary>
    Private Sub Hyperlink_金入り設計書_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim hyperlink As Hyperlink = CType(e.OriginalSource, Hyperlink)
            hyperlink.Foreground = Brushes.DarkBlue
            Dim 開く時URL As String = Uri.UnescapeDataString(hyperlink.NavigateUri.AbsoluteUri)
            If _ProTest Then
                IO.File.AppendAllText(
                    IO.Path.Combine(My.Application.Info.DirectoryPath, My.Application.Info.AssemblyName & ".txt"), 開く時URL & Environment.NewLine)
            End If

            Dim Page As Integer = 1
            Dim tagPage As Integer
            If Integer.TryParse(hyperlink.Tag, tagPage) Then
                Page = tagPage
            End If
            DL_PDF.run(開く時URL, _destDirectory, Page, True)

        Catch ex As Exception
            MessageBox.Show(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Opens a 金抜 file like the 金入 handler but passes False as the last argument. Nothing happens
    ''' when the Tag does not parse as an integer.
    ''' </summary>
    Private Sub Hyperlink_発注図書Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim hyperlink As Hyperlink = CType(e.OriginalSource, Hyperlink)
            hyperlink.Foreground = Brushes.DarkBlue
            Dim Page As Integer = 0
            If Integer.TryParse(hyperlink.Tag, Page) Then
                If _ProTest Then
                    IO.File.AppendAllText(
                         IO.Path.Combine(My.Application.Info.DirectoryPath, My.Application.Info.AssemblyName & ".txt"), hyperlink.NavigateUri.AbsoluteUri & Environment.NewLine)
                End If
                DL_PDF.run(Uri.UnescapeDataString(hyperlink.NavigateUri.AbsoluteUri), _destDirectory, Page, False)
            End If

        Catch ex As Exception
            MessageBox.Show(ex.ToString)
        End Try


    End Sub

    ''' <summary>
    ''' Opens a separate download window for the link; ダウンロード完了 handles the result.
    ''' </summary>
    Private Sub Hyperlink_その他の資料_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim hyperlink As Hyperlink = CType(e.OriginalSource, Hyperlink)
            hyperlink.Foreground = Brushes.DarkBlue
            Dim d As New SkClasses.WPF.Net.DownLoad_SingleWindow(hyperlink.NavigateUri.ToString, _destDirectory)
            AddHandler d.ダウンロード完了, AddressOf ダウンロード完了
            d.Show()
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Shows downloaded PDFs in its own windows; Window_Closing asks it to close them all.
    ''' </summary>
    Dim skWPF As New SkClasses.WPF.PDFViewerManeger

    ''' <summary>
    ''' Detaches itself first, so each download window reports only once. A path ending exactly in
    ''' ".pdf" opens in the PDF viewer at page 1, and any other path, including ".PDF", goes to
    ''' Process.Start.
    ''' </summary>
    Private Sub ダウンロード完了(sender As SkClasses.WPF.Net.DownLoad_SingleWindow, blnResult As Boolean, DownLoadData As SkClasses.WPF.Net.DownLoadData)
        Try
            RemoveHandler sender.ダウンロード完了, AddressOf ダウンロード完了
            If IO.Path.GetExtension(DownLoadData.destPath) = ".pdf" Then
                skWPF.PDFWindowTitle = IO.Path.GetFileName(DownLoadData.destPath)
                skWPF.PDFWindowSubTitle = " - 金入り設計書・発注図書検索閲覧"
                skWPF.ShowWebPDF_Sub(DownLoadData.destPath, 1, "", skWPF.PDFWindowTitle)

            Else
                Process.Start(DownLoadData.destPath)
            End If

        Catch ex As Exception
            MessageBox.Show(ex.ToString)
        End Try

    End Sub
    ''' <summary>
    ''' When the 発注者 changes, fetches its 部局 list (a blank first entry plus the returned names),
    ''' reselects the starting 部局, refreshes the date list and adjusts the result columns.
    ''' </summary>
    Private Sub ComboBox_発注者_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Try
            Dim list As New List(Of Row_Bukyoku)
            list.Add(New Row_Bukyoku)
            ' The 発注者 name is appended to the query as it is.
            Using reader As XmlReader = XmlReader.Create("http://" & webServiceDomain & "/WebService1.asmx/GetHaccyuusya_Bukyoku?haccyuusya=" & Me.ComboBox_発注者.SelectedItem.Content)
                reader.ReadToFollowing("Row_Bukyoku")
                Dim row As New Row_Bukyoku
                Do While (reader.Read())
                    Select Case reader.NodeType
                        Case XmlNodeType.Element
                            Select Case reader.LocalName
                                Case "部局名"
                                    row.部局名 = reader.ReadString
                            End Select
                        Case XmlNodeType.EndElement
                            If Not String.IsNullOrEmpty(row.部局名) Then
                                list.Add(row)
                            End If
                            row = New Row_Bukyoku
                    End Select
                Loop
            End Using
            Me.ComboBox_発注者_部局.ItemsSource = list

            Me.ComboBox_発注者_部局.SelectedValuePath = "部局名"
            ' Reapplies the 部局 passed to the constructor; when the new list has no such 部局名,
            ' nothing is selected.
            Me.ComboBox_発注者_部局.SelectedValue = _起動時発注者_部局

            ' The combo is shown only when there is something besides the blank entry.
            If list.Count > 1 Then
                Me.ComboBox_発注者_部局.Visibility = Windows.Visibility.Visible
            Else
                Me.ComboBox_発注者_部局.Visibility = Windows.Visibility.Collapsed
            End If

            Me.UpdateCombobox単価適用日()

            Dim comboItem As 発注者コンボ = TryCast(Me.ComboBox_発注者.SelectedItem, 発注者コンボ)
            If comboItem IsNot Nothing Then
                ' For 県コード 14 the 金入 column is widened to 580 and the 発注図書 and その他 columns are
                ' hidden; any other code restores a width of 150 and shows both.
                Select Case comboItem.県コード
                    Case 14
                        column金入り設計書.Width = 580
                        column発注図書.Visibility = Windows.Visibility.Collapsed
                        columnその他資料.Visibility = Windows.Visibility.Collapsed
                    Case Else
                        column金入り設計書.Width = 150
                        column発注図書.Visibility = Windows.Visibility.Visible
                        columnその他資料.Visibility = Windows.Visibility.Visible
                End Select
            End If


        Catch ex As Exception
            MessageBox.Show(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' The single list behind both date combos; UpdateCombobox単価適用日 clears and refills it.
    ''' </summary>
    Private _list単価適用日 As New List(Of Row_FileProperty)
    ''' <summary>
    ''' Rebuilds the date list for the current 発注者, 部局 and 事務所. It puts a blank row first, then adds
    ''' every returned row that has a 単価適用日. It always returns True, and errors only show a message.
    ''' </summary>
    Private Function UpdateCombobox単価適用日() As Boolean

        Try
            _list単価適用日.Clear()
            _list単価適用日.Add(New Row_FileProperty)

            Dim str支所 As String = ""
            If ComboBox_発注者_部局.SelectedItem Is Nothing Then

            Else
                str支所 = ComboBox_発注者_部局.SelectedItem.部局名
            End If

            Dim str事務所 As String = ""
            If ComboBox_発注者_事務所.SelectedItem Is Nothing Then

            Else
                str事務所 = ComboBox_発注者_事務所.SelectedItem.事務所名
            End If

            Using reader As XmlReader = XmlReader.Create("http://" & webServiceDomain & "/WebService1.asmx/GetListFileProperty_Bukyoku_Jimusyo2?haccyuusya=" & Me.ComboBox_発注者.SelectedItem.Content & "&bukyoku=" & str支所 & "&jimusyo=" & str事務所 & "&syanai=" & _社内)
                reader.ReadToFollowing("Row_FileProperty")
                Dim row As New Row_FileProperty
                Do While (reader.Read())
                    Select Case reader.NodeType
                        Case XmlNodeType.Element
                            Select Case reader.LocalName
                                Case "単価適用日"
                                    row.単価適用日 = reader.ReadString
                                Case "date単価適用日"
                                    row.date単価適用日 = reader.ReadString
                            End Select
                        Case XmlNodeType.EndElement
                            If Not String.IsNullOrEmpty(row.単価適用日) Then
                                _list単価適用日.Add(row)
                            End If
                            row = New Row_FileProperty
                    End Select
                Loop
            End Using

            ' Both combos are set to Nothing and back because the same list instance is refilled,
            ' which forces them to show the new contents.
            Me.ComboBox_単価適用日_開始.ItemsSource = Nothing
            Me.ComboBox_単価適用日_開始.ItemsSource = _list単価適用日
            Me.ComboBox_単価適用日_終了.ItemsSource = Nothing
            Me.ComboBox_単価適用日_終了.ItemsSource = _list単価適用日

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try


        Return True
    End Function

    Private Sub ComboBox_単価適用日_開始_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)

        Try
            Dim row = TryCast(ComboBox_単価適用日_開始.SelectedItem, Row_FileProperty)
            If row Is Nothing Then
                Exit Sub
            End If

            ' Choosing the blank start row offers the full list for the end date. Otherwise the
            ' end list keeps the blank row and the rows whose date単価適用日 is not earlier than the
            ' start row's.
            Dim list単価適用日_終了 = If(String.IsNullOrEmpty(row.単価適用日), _list単価適用日, _list単価適用日.Where(Function(u) row.date単価適用日 <= u.date単価適用日 Or String.IsNullOrEmpty(u.単価適用日)))

            Me.ComboBox_単価適用日_終了.ItemsSource = list単価適用日_終了
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
        End Try


    End Sub

    Private Sub ComboBox_単価適用日_終了_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)

    End Sub
    ''' <summary>
    ''' 検索テキストボックスのEnter感知
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub TextBox_SearchText_KeyDown(sender As Object, e As KeyEventArgs)
        ' Enter runs the search with placeholder arguments.
        If e.Key = Key.Enter Then
            Call Button_Search_Click(New Object, New RoutedEventArgs)
        End If

    End Sub

    ''' <summary>
    ''' Set once a LayoutUpdated pass has built the hyperlink cells; a new search or a sort clears
    ''' it so the cells are built again.
    ''' </summary>
    Dim _bln完了 As Boolean = False
    ''' <summary>
    ''' LayoutUpdated fires repeatedly, so the flag keeps this work to one pass. It stays False
    ''' while rowContainer is empty. Rows with 権限 False get no links. Columns 2, 3 and 4 hold the 金入
    ''' pages, the 金抜 pages and the other files.
    ''' </summary>
    Private Sub DataGrid1_LayoutUpdated(sender As Object, e As EventArgs) Handles DataGrid1.LayoutUpdated
        Try
            If _bln完了 Then
                Exit Sub
            End If
            For Each kv As KeyValuePair(Of Integer, DataGridRow) In rowContainer
                '行毎に呼ばれる
                Dim r As Row_PDFFile = TryCast(kv.Value.DataContext, Row_PDFFile)
                If r Is Nothing Then
                Else
                    If r.権限 = False Then
                        Continue For
                    End If
                    If r.ページ番号_金入 Is Nothing Then
                    Else
                        'ページ番号カラムのエレメントを取り出す
                        Dim element As FrameworkElement = DataGrid1.Columns(2).GetCellContent(r)

                        If element Is Nothing Then
                        Else
                            Dim WrapPanelX As WrapPanel = GetElement(Of WrapPanel)(element)
                            addWrapPanel内Hyperlink(WrapPanelX, r.ページ番号_金入, r.url_金入, "金入", r.権限)
                        End If
                    End If


                    If r.ページ番号 Is Nothing Then
                    Else

                        'ページ番号カラムのエレメントを取り出す
                        Dim element As FrameworkElement = DataGrid1.Columns(3).GetCellContent(r)

                        If element Is Nothing Then
                        Else
                            Dim WrapPanelX As WrapPanel = GetElement(Of WrapPanel)(element)
                            addWrapPanel内Hyperlink(WrapPanelX, r.ページ番号, r.url, "金抜", r.権限)
                        End If
                    End If

                    Dim element_フォルダ内ファイル As FrameworkElement = DataGrid1.Columns(4).GetCellContent(r)

                    If element_フォルダ内ファイル Is Nothing Then
                    Else

                        Dim StackPanel_その他資料 As StackPanel = GetElement(Of StackPanel)(element_フォルダ内ファイル)


                        If r.フォルダ内ファイル Is Nothing Then
                        Else
                            Dim aryフォルダ内ファイル = r.フォルダ内ファイル.Split("|")
                            For Each str As String In aryフォルダ内ファイル
                                If str.StartsWith("http://") Then
                                    Dim label As New Label
                                    Dim fileName = IO.Path.GetFileName(str)
                                    Dim Run As New Documents.Run(fileName)
                                    Run.FontSize = 13
                                    Dim Hyperlink As New Hyperlink(Run)
                                    AddHandler Hyperlink.Click, AddressOf Hyperlink_その他の資料_Click
                                    Hyperlink.NavigateUri = New Uri(str)
                                    Hyperlink.TargetName = "_blank"
                                    label.Content = Hyperlink
                                    label.Margin = New Thickness(3, 0, 0, 0)
                                    label.Padding = New Thickness(1)
                                    StackPanel_その他資料.Children.Add(label)
                                End If
                            Next
                        End If
                    End If
                End If

                _bln完了 = True

            Next
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
        End Try

    End Sub

    Private Sub DataGrid1_Sorting(sender As Object, e As DataGridSortingEventArgs) Handles DataGrid1.Sorting
        ' Sorting regenerates the cells, so clearing the flag lets the next layout pass add the
        ' links again.
        _bln完了 = False
    End Sub

    ''' <summary>
    ''' When the 部局 changes, fetches its 事務所 names (a blank first entry plus the returned names),
    ''' reselects the starting 事務所 and refreshes the date list.
    ''' </summary>
    Private Sub ComboBox_発注者_部局_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Try
            Dim list As New List(Of Row_Bukyoku)
            list.Add(New Row_Bukyoku)

            '支所名を指定した場合は、支所に属する事務所
            Dim str支所 As String = ""
            If ComboBox_発注者_部局.SelectedItem Is Nothing Then

            Else
                str支所 = ComboBox_発注者_部局.SelectedItem.部局名
            End If


            Using reader As XmlReader = XmlReader.Create("http://" & webServiceDomain & "/WebService1.asmx/GetHaccyuusya_Bukyoku_Jimusyo?haccyuusya=" & Me.ComboBox_発注者.SelectedItem.Content & "&bukyoku=" & str支所)
                reader.ReadToFollowing("Row_Bukyoku")
                Dim row As New Row_Bukyoku
                Do While (reader.Read())
                    Select Case reader.NodeType
                        Case XmlNodeType.Element
                            Select Case reader.LocalName
                                Case "事務所名"
                                    row.事務所名 = reader.ReadString
                            End Select
                        Case XmlNodeType.EndElement
                            If Not String.IsNullOrEmpty(row.事務所名) Then
                                list.Add(row)
                            End If
                            row = New Row_Bukyoku
                    End Select
                Loop
            End Using
            Me.ComboBox_発注者_事務所.ItemsSource = list

            Me.ComboBox_発注者_事務所.SelectedValuePath = "事務所名"
            ' Reapplies the constructor's レベル3 name; nothing is selected when the list does not
            ' contain it.
            Me.ComboBox_発注者_事務所.SelectedValue = _起動時発注者_レベル3

            If list.Count > 1 Then
                Me.ComboBox_発注者_事務所.Visibility = Windows.Visibility.Visible
            Else
                Me.ComboBox_発注者_事務所.Visibility = Windows.Visibility.Collapsed
            End If

            Me.UpdateCombobox単価適用日()
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
        End Try

    End Sub

    Private Sub ComboBox_発注者_事務所_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)

        ' A different 事務所 changes which 単価適用日 values the service returns.
        Me.UpdateCombobox単価適用日()

    End Sub
    ''' <summary>
    ''' A second way to start a search, with the same placeholder arguments as the Enter key
    ''' handler.
    ''' </summary>
    Private Sub TextBox_SearchText_EnterKeyDown(obj As Object)
        Call Button_Search_Click(New Object, New RoutedEventArgs)
    End Sub
    ''' <summary>
    ''' Saves the control settings, closes the PDF windows and stops the timer. A failure is logged
    ''' and shown, and the window stays open.
    ''' </summary>
    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs)
        Try
            Dim er As String
            '地歴ファイルを作成
            Call ControlConfigSave()

            If skWPF IsNot Nothing Then
                ' When closing fails without an error text, the window still closes; a non-blank
                ' error is thrown so the catch can cancel the close.
                If skWPF.CloseAllPDF(er) Then

                Else
                    If String.IsNullOrWhiteSpace(er) Then

                    Else
                        Throw New Exception(er)
                    End If
                End If
            End If

            dispatcherTimer.Stop()
            dispatcherTimer = Nothing

        Catch ex As Exception
            ' Writes the failure to the log as an Error entry.
            _mysklog.Append(ex.Message, EventLogEntryType.Error, 0)
            MessageBox.Show(ex.Message)
            ' Cancelling keeps the window open, so the user can close it again after the problem.
            e.Cancel = True
        End Try

    End Sub

    Private Sub Image_Help_MouseUp(sender As Object, e As MouseButtonEventArgs)
        ' Opens a help PDF from the service's site with the default handler.
        System.Diagnostics.Process.Start("http://www.pdf-search.example/doc/PDFが開けない場合.pdf")
    End Sub

    Private Sub ScrollViewer1_PreviewMouseWheel(sender As Object, e As MouseWheelEventArgs)
        'ScrollViewer スクロールのスピードを上げる
        Dim scrollviewer = CType(sender, ScrollViewer)
        ' The wheel delta is applied directly as a vertical offset, so one step of 120 scrolls 120
        ' units. Marking the event handled stops the built-in smaller scroll.
        scrollviewer.ScrollToVerticalOffset(scrollviewer.VerticalOffset - e.Delta)
        e.Handled = True
    End Sub

    Private Sub Button_メールでの問い合わせ_Click(sender As Object, e As RoutedEventArgs) Handles Button_メールでの問い合わせ.Click
        ' Opens the default mail client with a prefilled subject and body template; "%0d%0a" puts
        ' a line break after each field label.
        System.Diagnostics.Process.Start("mailto:support@pdf-search.example?" &
      "subject=金入り設計書・発注図書検索閲覧について" &
      "&body=お名前：%0d%0a" &
      "会社名：%0d%0a" &
      "ご希望の案件名：%0d%0a" &
      "発注者：%0d%0a" &
      "開札日：%0d%0a" &
      "その他お問い合わせ内容：")

    End Sub

    Private Sub ToolTip_MouseDown(sender As Object, e As MouseButtonEventArgs)
        ' Clicking toggles the keyword help tooltip open and closed.
        If (ToolTip_キーワードヘルプ.IsOpen) Then
            ToolTip_キーワードヘルプ.IsOpen = False
        Else
            ToolTip_キーワードヘルプ.IsOpen = True
        End If
    End Sub

    ''' <summary>
    ''' Public so the code that owns the window can release the downloader.
    ''' </summary>
    Public Sub DLSecuretyPDF_Dispose()
        DL_PDF.Dispose()
    End Sub

    Private Sub CheckBox_Readerで開く_Checked(sender As Object, e As RoutedEventArgs) Handles CheckBox_Readerで開く.Checked
        ' Checked also fires when code sets IsChecked, such as in Window_Loaded or when saved
        ' settings are applied.
        DL_PDF.acrobatReaderUse = True
    End Sub

    Private Sub CheckBox_Readerで開く_Click(sender As Object, e As RoutedEventArgs) Handles CheckBox_Readerで開く.Click
        ' Click fires only for user clicks, and it sets the flag in both directions, so unchecking
        ' turns it off.
        If CheckBox_Readerで開く.IsChecked.GetValueOrDefault Then
            DL_PDF.acrobatReaderUse = True
        Else
            DL_PDF.acrobatReaderUse = False
        End If

    End Sub
End Class
