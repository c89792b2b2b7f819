Imports System.IO
Imports System.Text.RegularExpressions

Public Class frmCPPSearchKeywords
    ''' <summary>
    ''' Highest index of a sheet-1 row array, so each row holds five values: subfolder, file name,
    ''' line number, function name and line text, written to columns A to E.
    ''' </summary>
    Private Const g_cnsFldCnt As Integer = 4             'テーブル内フィールド数
    ''' <summary>
    ''' Highest index of a sheet-2 row array: subfolder, file name and hit count, written to columns
    ''' A to C.
    ''' </summary>
    Private Const g_cnsFldCnt2 As Integer = 2            'テーブル２内フィールド数
    ''' <summary>
    ''' Longest line text stored in one cell. FP_SrcFileProc cuts longer text to 906 characters plus
    ''' "....", which gives exactly this length.
    ''' </summary>
    Private Const g_cnsCellMaxChars = 910
    Private g_objOmitDoubleClick As clsOmitDoubleClick2
    ''' <summary>
    ''' Every button and menu handler acts only when this flag is True and CheckDoubleClick(False)
    ''' returns False. The flag is also handed to the clsOmitDoubleClick2 constructor.
    ''' </summary>
    Private g_blnEnabledODC As Boolean = False        'ダブルクリックを許可するか否か
    Private g_strSystemTitle As String = ""            '指定されたシステムタイトル
    Private g_strRootPathName As String = ""            '指定されたルートパス名
    ''' <summary>
    ''' Keywords in search form, filled by FP_CheckForm: upper-cased for a plain search that ignores
    ''' case, otherwise as typed.
    ''' </summary>
    Private g_tblKeyword() As String                    '指定されたキーワード（複数）
    ''' <summary>
    ''' Omit folders for the current title. FP_SubFolderProc matches them by exact string equality
    ''' against each visited path.
    ''' </summary>
    Private g_tblOmitFolder() As String                 '除外するフォルダパス名（複数）
    Private g_blnOmitComment As Boolean = True          'コメント無視か否か
    Private g_blnCase As Boolean = True                 '大文字小文字を区別するか否か
    Private g_blnRegex As Boolean = False               '正規表現を使うか否か
    Private g_blnPrevNext As Boolean = False            '前後の行も抽出するか否か
    Private g_blnSearchCpp As Boolean = True            '検索対象がC++ファイルか否か
    Private g_blnSearchH As Boolean = False             '検索対象がHeaderファイルか否か
    Private g_blnSearchInl As Boolean = False           '検索対象がInlineファイルか否か
    Private g_blnSearchRc As Boolean = False            '検索対象がResourceファイルか否か
    ''' <summary>
    ''' Built by FP_CheckForm from the typed keywords joined with " | " and kept within 128
    ''' characters. It is printed in the left footer of both sheets.
    ''' </summary>
    Private g_strDispKeyword As String = ""             '表示キーワード（１から最大５までつなげる）
    ''' <summary>
    ''' Set from objExcel.Version after Excel starts. Versions up to 11 change g_intExcelRowCount to
    ''' 65536, later ones keep 1048576, and the row count caps how many result rows are written.
    ''' </summary>
    Private g_intExcelVersion As Integer = 11           'Excelバージョン
    Private g_intExcelRowCount As Integer = 1048576     'Excel行数
    ''' <summary>
    ''' Set after a completed run or a title deletion; only then does Form_FormClosed write titles
    ''' and options back to My.Settings.
    ''' </summary>
    Private g_swUpdate As Boolean = False               'レジストリ更新キーフラグ
    '
    Private Structure g_typSystem
        ''' <summary>
        ''' Sort key for the saved titles. GP_OK_Click sets the title just run to 0 so that sorting
        ''' moves it to the top, then renumbers all entries from 1.
        ''' </summary>
        Public NO As Integer
        Public SYS_NAME As String
        Public ROOTPATH As String
        ''' <summary>
        ''' Omit folders saved for the title. A title saved with none holds one empty string rather
        ''' than an empty array.
        ''' </summary>
        Public OMITPATH() As String
    End Structure
    Private g_tblSystem() As g_typSystem                'テーブル配列
    ''' <summary>
    ''' Highest valid index of g_tblSystem, or -1 when no title is saved. Loops use it as their
    ''' upper bound instead of the array length.
    ''' </summary>
    Private g_tblSystemMAX As Integer = -1              'テーブルMAX
    '
    Private g_intStatusLength As Integer = 100
    '
    Private g_tblSourceRow() As Object                  'シート１へ展開する行データ配列
    ''' <summary>
    ''' Highest filled index of g_tblSourceRow. Each element is a cloned Object array of g_cnsFldCnt
    ''' + 1 values, one per matching line, and the table restarts at -1 for each run.
    ''' </summary>
    Private g_tblSourceRowMax As Integer = -1           'シート１へ展開する行データ配列の最終サブスクリプト
    Private g_tblSourceRow2() As Object                 'シート２へ展開する行データ配列
    ''' <summary>
    ''' Highest filled index of g_tblSourceRow2. FP_SrcFileProc adds one element per searched file,
    ''' including files with no hit.
    ''' </summary>
    Private g_tblSourceRow2Max As Integer = -1          'シート２へ展開する行データ配列の最終サブスクリプト
    ''' <summary>
    ''' Subfolder part of the folder being scanned, relative to the root. FP_SubFolderProc sets it
    ''' just before the folder's files are read, and it goes into column A of both sheets.
    ''' </summary>
    Private g_strProgramId As String                    'Sheet1へ出力するID（一時退避用）
    '
    Private g_cnsYen As String = System.IO.Path.DirectorySeparatorChar

    ''' <summary>
    ''' In the designer nothing beyond InitializeComponent runs. Otherwise this creates the
    ''' double-click guard, sets the keyword grid to one fixed, unsortable column that starts
    ''' editing as soon as a cell is entered, titles the two folder pickers, and scales the form for
    ''' the screen DPI.
    ''' </summary>
    Public Sub New()
        '
        ' この呼び出しは、Windows フォーム デザイナで必要です。
        '
        InitializeComponent()
        '
        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        '
        If Me.DesignMode = False Then
            '
            g_objOmitDoubleClick = New clsOmitDoubleClick2(Me, True, Me.g_blnEnabledODC)
            '
            With DGV_KEYWORDS
                .AutoSize = False
                .AllowUserToResizeColumns = False
                .AllowUserToResizeRows = False
                .EnableHeadersVisualStyles = False
                .RowHeadersVisible = False
                .ColumnHeadersVisible = False
                .ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
                .ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
                .ColumnCount = 1
                .DefaultCellStyle.ForeColor = Color.Black
                .DefaultCellStyle.BackColor = Color.White
                .EditMode = DataGridViewEditMode.EditOnEnter
                ' The single column takes the grid width less VerticalScrollingOffset and a
                ' further 20 pixels. Auto-sizing is turned off so this width stays.
                Dim tmpColWidth As Integer = .Width - .VerticalScrollingOffset - 20
                With .Columns(0)
                    .Width = tmpColWidth
                    .AutoSizeMode = DataGridViewAutoSizeColumnMode.None
                    .SortMode = DataGridViewColumnSortMode.NotSortable
                    .ToolTipText = "検索キーワードを入力して下さい。"
                End With
            End With
            '
            With CCN_TXT_PATHNAME
                .Title = "ルートフォルダ"
                .DescriptionText = "「ルートフォルダ」を指定して下さい"
                .WindowName = Me.Text
            End With
            With CCN_DGV_PATHNAME
                .Title = "検索を除外するフォルダ"
                .DescriptionText = "「検索を除外するフォルダ」を指定して下さい" & ControlChars.NewLine & "(複数の場合は繰り返し指定できます)"
                .WindowName = Me.Text
            End With
            '
            GP_AdjustFormSizeByDpi(Me)
            '
        End If
    End Sub

    ''' <summary>
    ''' Records this form as g_objOwnerForm on every activation, as Form_Load also does at start.
    ''' </summary>
    Private Sub Form_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        '
        g_objOwnerForm = Me
        '
    End Sub

    Private Sub Form_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        '
        'ウィンドウの位置を記録します。
        If Me.WindowState = FormWindowState.Normal Then
            ' The location is stored only in the normal state, so closing while minimized or
            ' maximized keeps the last saved normal position.
            My.Settings.FormLocation = Me.Location
        End If
        '
        'レジストリ更新が必要か判定
        If g_swUpdate = True Then
            '
            Dim intCNT As Integer
            Dim strRECORD As String
            Dim intCNT2 As Integer
            Dim strJOIN As String = String.Empty
            '
            With My.Settings
                '
                'システム情報
                For intCNT = 0 To g_tblSystemMAX
                    '
                    With g_tblSystem(intCNT)
                        ' Each title becomes one record: name, root path and every omit path,
                        ' joined by tabs. Example: title T with root R and omit paths O1 and O2
                        ' becomes "T<Tab>R<Tab>O1<Tab>O2". Form_Load splits this text back in the
                        ' same layout.
                        strRECORD = .SYS_NAME & ControlChars.Tab & .ROOTPATH
                        For intCNT2 = 0 To .OMITPATH.GetUpperBound(0)
                            strRECORD = strRECORD & ControlChars.Tab & .OMITPATH(intCNT2)
                        Next
                    End With
                    ' A line break goes only between records, so the saved text neither starts nor
                    ' ends with one; with no titles it is empty.
                    If strJOIN.Length <> 0 Then
                        strJOIN = strJOIN & ControlChars.NewLine
                    End If
                    strJOIN = strJOIN & strRECORD
                    '
                Next
                ' SystemInfo receives all records at once. The option values stored below are
                ' those captured by the last run or loaded at start.
                .SystemInfo = strJOIN
                '
                'オプション内容
                .OmitComment = g_blnOmitComment
                .UCase = g_blnCase
                .Regex = g_blnRegex
                .PrevNext = g_blnPrevNext
                .SearchCpp = g_blnSearchCpp
                .SearchH = g_blnSearchH
                .SearchInl = g_blnSearchInl
                .SearchRc = g_blnSearchRc
                '
            End With
            '
        End If
        '
    End Sub

    Private Sub Form_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '
        g_objOwnerForm = Me                      'オーナーフォームを指定
        My.Application.TargetForm = Me
        '
        Dim intCNT As Integer = 0
        '
        '(初回アプリ起動時)ユーザー設定の再生
        If My.Settings.UpdateRequired = True Then
            ' After a version change the saved settings are copied forward once. UpdateRequired is
            ' then cleared and saved, so later starts skip this step.
            My.Settings.Upgrade()
            My.Settings.UpdateRequired = False
            My.Settings.Save()
        End If
        '
        Dim strSystemSetting As String = String.Empty & My.Settings.SystemInfo
        Dim tblSystemInfo() As String
        Dim tblField() As String
        Dim intCNT2 As Integer
        Dim intCNT3 As Integer
        ' Titles are rebuilt from the text that Form_FormClosed wrote. Records are split at Cr;
        ' the Lf that a CrLf break leaves at the start of the next record is removed by Trim on
        ' the name.
        If strSystemSetting.Length > 0 Then
            tblSystemInfo = strSystemSetting.Split(ControlChars.Cr)
            g_tblSystemMAX = tblSystemInfo.GetUpperBound(0)
            ReDim g_tblSystem(g_tblSystemMAX)
            For intCNT = 0 To g_tblSystemMAX
                tblField = tblSystemInfo(intCNT).Split(ControlChars.Tab)
                With g_tblSystem(intCNT)
                    ' NO starts at 1 in saved order and serves as the sort key in GP_OK_Click.
                    .NO = intCNT + 1
                    .SYS_NAME = tblField(0).Trim
                    .ROOTPATH = tblField(1).Trim
                    ' Fields from index 2 on are omit paths. Example: four fields (upper bound 3)
                    ' give OMITPATH(0 To 1), holding fields 2 and 3.
                    If tblField.GetUpperBound(0) >= 2 Then
                        ReDim .OMITPATH(tblField.GetUpperBound(0) - 2)
                        intCNT2 = 2
                        intCNT3 = 0
                        Do While intCNT2 <= tblField.GetUpperBound(0)
                            .OMITPATH(intCNT3) = tblField(intCNT2).Trim
                            intCNT2 += 1
                            intCNT3 += 1
                        Loop
                    Else
                        ' A title with no omit path gets one empty string, matching what
                        ' GP_OK_Click stores in the same case.
                        ReDim .OMITPATH(0)
                        .OMITPATH(0) = String.Empty
                    End If
                End With
            Next
        Else
            ' With no saved titles, g_tblSystem becomes an empty array and MAX is -1, so every
            ' loop bounded by g_tblSystemMAX does nothing.
            g_tblSystemMAX = -1
            ReDim g_tblSystem(g_tblSystemMAX)
        End If
        ' The omit list starts empty; choosing a title in the combo box fills it.
        ReDim g_tblOmitFolder(-1)
        '
        '常に前回起動時の状態を再現する
        With My.Settings
            ' Options are restored from the values Form_FormClosed last saved, whatever was chosen
            ' since.
            g_blnOmitComment = .OmitComment
            g_blnCase = .UCase
            g_blnRegex = .Regex
            g_blnPrevNext = .PrevNext
            g_blnSearchCpp = .SearchCpp
            g_blnSearchH = .SearchH
            g_blnSearchInl = .SearchInl
            g_blnSearchRc = .SearchRc
        End With
        '
        ''ステータス文字列長が見える文字数
        Dim tmpTextBox As New TextBox
        ' A throwaway TextBox with the status font and status bar width measures how many
        ' characters fit. The count less 16 caps the folder path shown in the status text during a
        ' run.
        tmpTextBox.Font = STS_STATUS.Font
        tmpTextBox.Width = StatusStrip1.Width
        g_intStatusLength = FP_GetLengthShowable(tmpTextBox) - 16
        tmpTextBox.Dispose()
        tmpTextBox = Nothing
        '
        ''フォームの位置を復元します。
        Call GP_FormAdjustLocation1(Me, My.Settings.FormLocation, False, Nothing)
        '
    End Sub
    Private Sub Form_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        '
        If g_tblSystemMAX >= 0 Then
            Dim intIDX As Integer
            With CBO_SYSTEM_TITLE
                With .Items
                    If .Count <> 0 Then
                        .Clear()
                    End If
                    For intIDX = 0 To g_tblSystemMAX
                        .Add(g_tblSystem(intIDX).SYS_NAME)
                    Next
                End With
                ' Setting SelectedIndex to 0 raises SelectedIndexChanged, which loads the first
                ' title's root path and omit folders into the pickers.
                .SelectedIndex = 0
            End With
        Else
            ' With no saved title, the title, root path and omit list all start blank.
            g_strSystemTitle = String.Empty
            g_strRootPathName = String.Empty
            CBO_SYSTEM_TITLE.Text = g_strSystemTitle
            CCN_TXT_PATHNAME.PathName = g_strRootPathName
            CCN_DGV_PATHNAME.ClearList()
        End If
        '
        With DGV_KEYWORDS.Rows
            If .Count <> 0 Then
                .Clear()
            End If
        End With
        '
        CHK_OMIT_COMMENTS.Checked = g_blnOmitComment
        CHK_CASE.Checked = g_blnCase
        CHK_REGEX.Checked = g_blnRegex
        CHK_PREV_NEXT.Checked = g_blnPrevNext

        CHK_SEARCH_CPP.Checked = g_blnSearchCpp
        CHK_SEARCH_H.Checked = g_blnSearchH
        CHK_SEARCH_INL.Checked = g_blnSearchInl
        CHK_SEARCH_RC.Checked = g_blnSearchRc
        STS_STATUS.Text = "タイトル、ルートフォルダ、キーワード等を指定して「処理開始」をクリックして下さい。 (Ver" & My.Application.Info.Version.ToString & ")"
        ' Focus goes to the keyword grid when titles exist, otherwise to the title box with no
        ' current grid cell. Me.Select then lets the form receive keys first.
        If g_tblSystem.GetUpperBound(0) >= 0 Then
            DGV_KEYWORDS.Rows(0).Cells(0).Selected = True
            DGV_KEYWORDS.Select()
        Else
            CBO_SYSTEM_TITLE.Select()
            DGV_KEYWORDS.CurrentCell = Nothing
        End If
        Me.Select()         'キーの受信はフォームから開始するケース
        '
        g_objOmitDoubleClick.Shown = True
        '
    End Sub

    Private Sub BTN_OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BTN_OK.Click
        '
        If Me.g_blnEnabledODC = True Then
            If g_objOmitDoubleClick.CheckDoubleClick(False) = False Then
                ' Focus moves to the button and pending events run before GP_OK_Click reads the
                ' form.
                BTN_OK.Focus()
                Application.DoEvents()
                GP_OK_Click()
            End If
        End If
        '
    End Sub

    Private Sub BTN_CANCEL_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BTN_CANCEL.Click
        '
        If Me.g_blnEnabledODC = True Then
            If g_objOmitDoubleClick.CheckDoubleClick(False) = False Then
                ' During a run the click only sets g_swPrintCancel, and FP_SubFolderProc asks
                ' about it on entering the next folder. Outside a run the form closes.
                If g_swExcelDuringProc = True Then
                    g_swPrintCancel = True
                    Exit Sub
                End If
                Me.Close()
            End If
        End If
        '
    End Sub

    Private Sub Form_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' Mono's DoEvents does not hand Esc to the CancelButton during a run, so the form, which
        ' has the focus then, takes it here. On Windows the CancelButton takes Esc first.
        If e.KeyCode = Keys.Escape AndAlso g_swExcelDuringProc = True Then
            BTN_CANCEL.PerformClick()
        End If
    End Sub

    Private Sub BTN_PATHNAME_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BTN_PATHNAME.Click
        '
        If Me.g_blnEnabledODC = True Then
            If g_objOmitDoubleClick.CheckDoubleClick(False) = False Then
                CCN_TXT_PATHNAME.ShowFolderBrowserDialog()
            End If
        End If
        '
    End Sub

    Private Sub BTN_PATHNAME2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BTN_PATHNAME2.Click
        '
        If Me.g_blnEnabledODC = True Then
            If g_objOmitDoubleClick.CheckDoubleClick(False) = False Then
                CCN_DGV_PATHNAME.ShowFolderBrowserDialog()
            End If
        End If
        '
    End Sub

    Private Sub CBO_SYSTEM_TITLE_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CBO_SYSTEM_TITLE.SelectedIndexChanged
        '
        Dim intIDX As Integer = CBO_SYSTEM_TITLE.SelectedIndex
        ' SelectedIndex is -1 when the list was cleared or text was typed without choosing an
        ' item; nothing is loaded then.
        If intIDX >= 0 Then
            '
            'ルートパス名を取り込みます。
            CCN_TXT_PATHNAME.PathName = g_tblSystem(intIDX).ROOTPATH
            '
            '検索除外パス名群を取り込みます。
            If g_tblSystem(intIDX).OMITPATH IsNot Nothing Then
                ' The title's omit paths are copied, so later changes to g_tblOmitFolder do not
                ' reach the saved entry until a run writes it back.
                g_tblOmitFolder = CType(g_tblSystem(intIDX).OMITPATH.Clone, String())
            Else
                ReDim g_tblOmitFolder(-1)
            End If
            '
            GP_Disp_DGV_OmitFolder()
            '
        End If
        '
    End Sub

    Private Sub CMS_PASTE_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CMS_PASTE.Click
        '
        If Me.g_blnEnabledODC = True Then
            If g_objOmitDoubleClick.CheckDoubleClick(False) = False Then
                If Clipboard.ContainsText Then
                    Dim tmpData As String = String.Empty & Clipboard.GetText()        'DBNULL → ""
                    If tmpData.Length <> 0 Then
                        ' Lines are split at Cr and every Lf is removed, so CrLf text yields one
                        ' keyword per line and empty lines are dropped. Example: "abc" CrLf "def"
                        ' CrLf gives two rows, abc and def.
                        Dim tmpDataList As String() = tmpData.Split(ControlChars.Cr)
                        Dim intCNT As Integer = 0
                        Dim intIDX As Integer = -1
                        With DGV_KEYWORDS
                            If .Rows.Count <> 0 Then
                                ' Pasting replaces all existing keywords rather than adding to
                                ' them.
                                .Rows.Clear()
                            End If
                            Do While intCNT <= tmpDataList.GetUpperBound(0)
                                Dim tmpDataTrimNewLine As String = tmpDataList(intCNT).Replace(ControlChars.Lf, String.Empty) '余計な改行を除く
                                If tmpDataTrimNewLine.Length <> 0 Then
                                    .Rows.Add()
                                    intIDX += 1
                                    .Rows(intIDX).Cells(0).Value = tmpDataTrimNewLine
                                End If
                                intCNT += 1
                            Loop
                        End With
                    End If
                End If
            End If
        End If
        '
    End Sub

    Private Sub DGV_KEYWORDS_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles DGV_KEYWORDS.DragDrop
        'ドロップされたとき実行されます 
        '
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            'ドロップされたすべてのファイル名を取得する
            Dim fileName As String() = CType(e.Data.GetData(DataFormats.FileDrop), String())
            Try
                ' Brings this window to the front after the drop; a failure here is ignored and
                ' the drop goes on.
                AppActivate(Me.Text)
            Catch ex As Exception
                '起動中の別プログラムを操作できなかった時の例外回避
            End Try
            '
            'ドロップされたファイルが１件で、拡張子がテキストの場合のみキーワード追加
            If fileName.Length <> 1 Then
                ' More than one dropped file ends here without touching the grid.
                Exit Sub
            End If
            Dim strREC As String = fileName(0)
            ' The extension is compared in upper case, so .txt and .TXT both pass; any other
            ' extension leaves the grid unchanged.
            If Path.GetExtension(strREC).ToUpper <> ".TXT" Then
                Exit Sub
            End If
            '
            'ドロップされたテキストより指定キーワードを抽出
            Try
                With DGV_KEYWORDS
                    ' The file is read with the system default encoding, and each line, empty ones
                    ' included, becomes one row that replaces the old keywords. FP_CheckForm later
                    ' skips the empty rows.
                    Using SR As StreamReader = New StreamReader(strREC, System.Text.Encoding.Default)   '標準Encordingセットでファイルオープン
                        Dim intRow As Integer = 0
                        If .Rows.Count <> 0 Then
                            .Rows.Clear()                           '元の内容をクリア
                        End If
                        Do While SR.EndOfStream = False
                            .Rows.Add()
                            .Rows.Item(intRow).Cells(0).Value = SR.ReadLine()
                            intRow += 1
                        Loop
                        SR.Close()
                    End Using
                End With
                '
            Catch ex As Exception
                ' A read failure shows the exception text. By then the old rows are cleared, so
                ' the grid holds only the lines read before the failure.
                Call MessageBox2.DialogShow(Me, "ファイルの読み出しに失敗しました。" & ControlChars.NewLine & ex.Message, "C++キーワード使用一覧作成", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
            End Try
            '
        End If
        '
        DGV_KEYWORDS.CurrentCell = Nothing
        '
    End Sub

    Private Sub DGV_KEYWORDS_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles DGV_KEYWORDS.DragEnter
        'DragEnterイベントで、ドロップされるデータの形式を調べ、コピーが許可される形式ならDragDropイベントハンドラで処理するようにする
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            ' Copy is offered only for file drops; other data gets no effect, so DragDrop is not
            ' raised for it.
            e.Effect = DragDropEffects.Copy
        End If
    End Sub

    Private Sub DGV_KEYWORDS_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles DGV_KEYWORDS.CellValueChanged
        ' Under Mono the grid begins an edit on a row added in code before its value is set, and
        ' ending that edit writes its old text back even when nothing was typed. Refreshing an
        ' unchanged edit keeps the value set by the paste or the dropped file.
        If DGV_KEYWORDS.IsCurrentCellInEditMode AndAlso DGV_KEYWORDS.IsCurrentCellDirty = False Then
            DGV_KEYWORDS.RefreshEdit()
        End If
    End Sub

    Private Sub DGV_Keywords_Leave(sender As Object, e As EventArgs) Handles DGV_KEYWORDS.Leave
        ' Clearing the current cell on leaving removes the selection highlight from the grid.
        DGV_KEYWORDS.CurrentCell = Nothing
    End Sub

    Private Sub MNU_CLEAR_KEYWORD_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MNU_CLEAR_KEYWORD.Click
        '
        If g_blnEnabledODC = True Then
            If g_objOmitDoubleClick.CheckDoubleClick(False) = False Then
                '
                With DGV_KEYWORDS
                    If .Rows.Count > 0 Then
                        ' A grid whose first row is only the new-row placeholder counts as empty,
                        ' so no prompt appears.
                        If .Rows(0).IsNewRow = False Then
                            If MessageBox2.DialogShow(Me, "「検索キーワード」を消去します。" & ControlChars.NewLine & _
                                                          "よろしいですね？", _
                                                      "C++キーワード使用一覧作成", MessageBoxButtons.YesNo, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Yes Then
                                .Rows.Clear()
                                ' The stored keyword table is emptied as well. FP_CheckForm
                                ' rebuilds it from the grid on every run.
                                ReDim g_tblKeyword(-1)
                            End If
                        End If
                    End If
                End With
                '
            End If
        End If
        '
    End Sub

    Private Sub MNU_CLEAR_OMITPATH_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MNU_CLEAR_OMITPATH.Click
        '
        If g_blnEnabledODC = True Then
            If g_objOmitDoubleClick.CheckDoubleClick(False) = False Then
                '
                With CCN_DGV_PATHNAME
                    ' Asks only when the omit list is non-empty. On Yes both the picker and
                    ' g_tblOmitFolder are emptied, and a run then saves the title with no omit
                    ' path.
                    If .PathName.Length <> 0 Then
                        If MessageBox2.DialogShow(Me, "「検索を除外するフォルダ」を消去します。" & ControlChars.NewLine & _
                                                      "よろしいですね？", _
                                                  "C++キーワード使用一覧作成", MessageBoxButtons.YesNo, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Yes Then
                            .ClearList()
                            ReDim g_tblOmitFolder(-1)
                        End If
                    End If
                End With
                '
            End If
        End If
        '
    End Sub

    Private Sub MNU_DELETE_TITLE_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MNU_DELETE_TITLE.Click
        '
        If g_blnEnabledODC = True Then
            If g_objOmitDoubleClick.CheckDoubleClick(False) = False Then
                If CBO_SYSTEM_TITLE.SelectedIndex >= 0 Then
                    If g_tblSystemMAX >= 0 Then
                        If MessageBox2.DialogShow(Me, "システムタイトル「" & CBO_SYSTEM_TITLE.Text & "」を削除します。" & ControlChars.NewLine & _
                                                      "よろしいですね？", _
                                                  "C++キーワード使用一覧作成", MessageBoxButtons.YesNo, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Yes Then
                            ' Inputs are disabled while the title table and combo box are rebuilt.
                            GP_SetEnabled(False)
                            Dim intCNT As Integer = 0
                            Dim intCNT2 As Integer = -1
                            ' Entries are copied from a clone into a rebuilt array, skipping the
                            ' selected index; ReDim Preserve grows the new array one slot at a
                            ' time. Example: titles A, B and C with B selected leave A and C, with
                            ' MAX 1.
                            Dim tmpTable() As g_typSystem = CType(g_tblSystem.Clone, g_typSystem())
                            ReDim g_tblSystem(intCNT2)
                            Do While intCNT <= g_tblSystemMAX
                                If intCNT <> CBO_SYSTEM_TITLE.SelectedIndex Then
                                    intCNT2 += 1
                                    ReDim Preserve g_tblSystem(intCNT2)
                                    g_tblSystem(intCNT2) = tmpTable(intCNT)
                                End If
                                intCNT += 1
                            Loop
                            ' MAX drops by one. NO values keep their gap until the next run
                            ' renumbers them.
                            g_tblSystemMAX -= 1
                            With CBO_SYSTEM_TITLE
                                With .Items
                                    If .Count <> 0 Then
                                        .Clear()
                                    End If
                                    intCNT = 0
                                    Do While intCNT <= g_tblSystemMAX
                                        .Add(g_tblSystem(intCNT).SYS_NAME)
                                        intCNT += 1
                                    Loop
                                End With
                                ' Selecting index 0 reloads the paths through
                                ' SelectedIndexChanged. With no title left, the title and both
                                ' pickers are cleared here directly.
                                If g_tblSystemMAX >= 0 Then
                                    .SelectedIndex = 0
                                Else
                                    .SelectedIndex = -1
                                    .Text = String.Empty
                                    CCN_TXT_PATHNAME.PathName = String.Empty
                                    CCN_DGV_PATHNAME.ClearList()
                                End If
                            End With
                            GP_SetEnabled(True)
                            ' Marks the settings for saving at close, so the deletion persists.
                            g_swUpdate = True        'レジストリ更新キーフラグ
                        End If
                    End If
                End If
            End If
        End If
        '
    End Sub

    Private Sub MNU_GUIDE_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MNU_GUIDE.Click
        '
        If g_blnEnabledODC = True Then
            If g_objOmitDoubleClick.CheckDoubleClick(False) = False Then
                Dim tmpPath As String = My.Application.Info.DirectoryPath
                ' The guide text file is looked for beside the executable. The separator is
                ' appended only when the directory path lacks it.
                If tmpPath.EndsWith(g_cnsYen) = False Then
                    tmpPath &= g_cnsYen
                End If
                Try
                    ' Process.Start opens the file with the program the system associates with it;
                    ' any failure shows its message.
                    Process.Start(tmpPath & "C++キーワード使用一覧.txt")
                Catch ex As Exception
                    Call MessageBox2.DialogShow(Me, ex.Message, "CPPSearchKeywords", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs one search. It validates and confirms, walks the folder tree to fill the row tables,
    ''' opens Excel, formats and writes both sheets, then saves the title with its paths at the top
    ''' of the list. Each early exit restores g_swExcelDuringProc, the input state and the status
    ''' text.
    ''' </summary>
    Private Sub GP_OK_Click()
        '
        If FP_CheckForm() = True Then
            If MessageBox2.DialogShow(Me, "指定の内容で処理を開始します。" & ControlChars.NewLine & _
                                          "よろしいですね？" & ControlChars.NewLine & _
                                          ControlChars.NewLine & _
                                          "※処理中はExcelを操作しないで下さい。", _
                                      "C++キーワード使用一覧作成", MessageBoxButtons.YesNo, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Yes Then
                '
                'Excelシートに展開する配列テーブルの作成
                g_swExcelDuringProc = True              'Excel処理実行中
                ' While g_swExcelDuringProc is set, Cancel and Esc request a stop instead of
                ' closing the form. g_swPrintCancel holds that request, and g_strFatalErrMSG is
                ' filled by FP_SubFolderProc when a folder or file fails.
                g_swPrintCancel = False                 'キャンセルボタンクリックフラグOFF
                g_strFatalErrMSG = String.Empty
                GP_SetEnabled(False)                    '項目の入力規制
                ' Mono hands the focus back to BTN_OK, disabled just now, and then no key reaches
                ' the form; with the focus on the form, Esc reaches Form_KeyDown.
                Me.Focus()
                ' Both row tables restart empty, because FP_SrcFileProc only ever appends to them.
                g_tblSourceRowMax = -1                  'テーブル初期化：シート１へ展開する行データ配列の最終サブスクリプト
                ReDim g_tblSourceRow(g_tblSourceRowMax)   'テーブル初期化：シート１へ展開する行データ配列
                g_tblSourceRow2Max = -1                 'テーブル初期化：シート２へ展開する行データ配列の最終サブスクリプト
                ReDim g_tblSourceRow2(g_tblSourceRow2Max) 'テーブル初期化：シート２へ展開する行データ配列
                '
                'サブフォルダ検索し、データのあった項目をテーブル群への格納
                g_blnSearchCpp = CHK_SEARCH_CPP.Checked
                ' The four file-type switches are copied from their checkboxes here, since
                ' FP_CheckForm only checks that at least one is on.
                g_blnSearchH = CHK_SEARCH_H.Checked
                g_blnSearchInl = CHK_SEARCH_INL.Checked
                g_blnSearchRc = CHK_SEARCH_RC.Checked
                ' A False result with no message (a cancel) falls through to the Excel output with
                ' whatever rows were collected. With a message, rows collected before the failure
                ' are still output. With no hit collected, neither goes to Excel.
                If FP_SubFolderProc(g_strRootPathName) = False Then
                    If g_strFatalErrMSG.Length <> 0 Then
                        Call MessageBox2.DialogShow(Me, g_strFatalErrMSG, "C++キーワード使用一覧作成", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                    End If
                    If g_tblSourceRowMax < 0 Then
                        g_swExcelDuringProc = False
                        GP_SetEnabled(True)
                        STS_STATUS.Text = "タイトル、ルートフォルダ、キーワード等を指定して「処理開始」をクリックして下さい。"
                        Exit Sub
                    End If
                Else
                    If g_tblSourceRowMax < 0 Then
                        ' A complete walk that found no matching line reports this and skips
                        ' Excel.
                        Call MessageBox2.DialogShow(Me, "対象となるキーワードは１件もありません。", "C++キーワード使用一覧作成", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
                        g_swExcelDuringProc = False
                        GP_SetEnabled(True)
                        STS_STATUS.Text = "タイトル、ルートフォルダ、キーワード等を指定して「処理開始」をクリックして下さい。"
                        Exit Sub
                    End If
                End If
                '
                'Entity型定義
                Dim objExcel As Object = Nothing
                Dim objWBK As Object = Nothing
                Dim objSH1 As Object = Nothing
                Dim objSH2 As Object = Nothing
                '
                'Excel起動
                STS_STATUS.Text = "Excelを起動しています．．．．"
                Refresh()
                Application.DoEvents()
                ' A False result from FP_GetWorkbook ends the run with nothing written.
                ' OPT_NEW_INSTANCE.Checked is passed through to it.
                If FP_GetWorkbook(Me, String.Empty, objExcel, objWBK, 0, False, OPT_NEW_INSTANCE.Checked, True, True) = False Then
                    g_swExcelDuringProc = False
                    GP_SetEnabled(True)
                    STS_STATUS.Text = "タイトル、ルートフォルダ、キーワード等を指定して「処理開始」をクリックして下さい。"
                    Exit Sub
                End If
                'Excelバージョン
                g_intExcelVersion = CInt(Val(objExcel.Version))
                If g_intExcelVersion <= 11 Then g_intExcelRowCount = 65536
                '
                'Excelシートに展開する配列テーブルの展開
                STS_STATUS.Text = "シート展開用テーブルを作成しています．．．．"
                StatusStrip1.Refresh()
                Application.DoEvents()
                ' Row 1 holds headings, so data fits rows 2 up to the row count, which is indexes
                ' 0 to count - 2. Example: 65536 rows gives a max index of 65534, which is 65535
                ' data rows; hits beyond that are not written and are reported at the end.
                Dim intTblOFSMax As Integer = g_intExcelRowCount - 2
                Dim intTblOFS As Integer = g_tblSourceRowMax
                If intTblOFS > intTblOFSMax Then intTblOFS = intTblOFSMax
                ' Each row's Object array is copied into a two-dimensional array so that one
                ' Range.Value assignment writes the whole block, rows by columns 0 to 4.
                Dim tmp2DimSheet1(intTblOFS, g_cnsFldCnt) As Object 'シート１へ展開する２次元Object配列
                Dim intRow As Integer = 0
                Dim intCol As Integer
                Do While intRow <= intTblOFS
                    For intCol = 0 To g_cnsFldCnt
                        tmp2DimSheet1(intRow, intCol) = g_tblSourceRow(intRow)(intCol)
                    Next
                    intRow += 1
                Loop
                Dim intTblOFS2Max As Integer = g_tblSourceRow2Max
                If intTblOFS2Max > intTblOFSMax Then intTblOFS2Max = intTblOFSMax
                ' Sheet 2 gets the same treatment, with three columns and the same row cap.
                Dim tmp2DimSheet2(intTblOFS2Max, g_cnsFldCnt2) As Object 'シート２へ展開する２次元Object配列
                intRow = 0
                Do While intRow <= intTblOFS2Max
                    For intCol = 0 To g_cnsFldCnt2
                        tmp2DimSheet2(intRow, intCol) = g_tblSourceRow2(intRow)(intCol)
                    Next
                    intRow += 1
                Loop
                '
                'Excelシートに展開
                STS_STATUS.Text = "Excelシートに展開しています．．．．"
                StatusStrip1.Refresh()
                Application.DoEvents()
                GP_ExcelStopScreenUpdate(objExcel)
                GP_SetUpSheet(objExcel, objWBK, objSH1, objSH2)
                ' The target range runs from row 2 to intTblOFS + 2, matching the array's row
                ' count. Example: 3 hits give intTblOFS 2, filling A2:E4.
                Dim tmp_AD2 As Integer = intTblOFS + 2
                With objSH1
                    .Range(.Cells(2, 1), .Cells(tmp_AD2, 5)).Value = tmp2DimSheet1
                    'PageSetupシートは別途tryを掛ける
                    Try
                        ' In these header and footer codes, &"font" picks the font and &9 or &6
                        ' the point size. The left header shows the title, the right header the
                        ' run time and the left footer the keyword list. A PageSetup error is
                        ' ignored so the written data stays.
                        With .PageSetup
                            .LeftHeader = "&""ＭＳ Ｐゴシック""&9 " & g_strSystemTitle
                            .RightHeader = "&""ＭＳ ゴシック""&9 " & Now.ToString
                            .LeftFooter = "&""ＭＳ ゴシック""&6 キーワード：" & g_strDispKeyword
                        End With
                    Catch ex As Exception
                    End Try
                End With
                '
                Dim tmp_AD3 As Integer = intTblOFS2Max + 2
                With objSH2
                    .Range(.Cells(2, 1), .Cells(tmp_AD3, 3)).Value = tmp2DimSheet2
                    'PageSetupシートは別途tryを掛ける
                    Try
                        With .PageSetup
                            .LeftHeader = "&""ＭＳ Ｐゴシック""&9 " & g_strSystemTitle
                            .RightHeader = "&""ＭＳ ゴシック""&9 " & Now.ToString
                            .LeftFooter = "&""ＭＳ ゴシック""&6 キーワード：" & g_strDispKeyword
                        End With
                    Catch ex As Exception
                    End Try
                End With
                '
                'Worksheet選択解除
                STS_STATUS.Text = "処理終了．．．．"
                StatusStrip1.Refresh()
                Application.DoEvents()
                GP_SuspendExcelProc(objExcel, objWBK, True, True)
                '
                'レジストリ更新
                Dim intTblIDX As Integer
                ' Looks for the title just run. If none matches, the For loop leaves intTblIDX at
                ' MAX + 1, and a new slot is appended for it.
                For intTblIDX = 0 To g_tblSystemMAX
                    If g_tblSystem(intTblIDX).SYS_NAME = g_strSystemTitle Then
                        Exit For
                    End If
                Next
                If intTblIDX > g_tblSystemMAX Then
                    g_tblSystemMAX = intTblIDX
                    ReDim Preserve g_tblSystem(g_tblSystemMAX)
                End If
                With g_tblSystem(intTblIDX)
                    ' NO 0 is below every other NO, which start at 1, so the sort below moves this
                    ' title to the front.
                    .NO = 0
                    .SYS_NAME = g_strSystemTitle
                    .ROOTPATH = g_strRootPathName
                    ' The omit list is copied element by element, so the saved entry gets its own
                    ' array.
                    If g_tblOmitFolder IsNot Nothing Then
                        ReDim .OMITPATH(g_tblOmitFolder.GetUpperBound(0))
                        intRow = 0
                        Do While intRow <= g_tblOmitFolder.GetUpperBound(0)
                            .OMITPATH(intRow) = g_tblOmitFolder(intRow)
                            intRow += 1
                        Loop
                    Else
                        ReDim .OMITPATH(0)
                        .OMITPATH(0) = String.Empty
                    End If
                End With
                '
                'No再設定
                Dim stSortKey() As Integer
                ReDim stSortKey(g_tblSystemMAX)
                For intTblIDX = 0 To g_tblSystemMAX
                    stSortKey(intTblIDX) = g_tblSystem(intTblIDX).NO
                Next
                ' Sorts the titles by NO, then renumbers them from 1. Example: A 1, B 2, C 3, run
                ' with C: C gets 0, the order becomes C, A, B, and they are numbered 1, 2, 3.
                Array.Sort(Of Integer, g_typSystem)(stSortKey, g_tblSystem)
                For intTblIDX = 0 To g_tblSystemMAX
                    g_tblSystem(intTblIDX).NO = intTblIDX + 1
                Next
                'カレントNo再設定
                With CBO_SYSTEM_TITLE
                    With .Items
                        If .Count <> 0 Then
                            .Clear()
                        End If
                        'タイトルリスト再作成
                        For intTblIDX = 0 To g_tblSystemMAX
                            .Add(g_tblSystem(intTblIDX).SYS_NAME)
                        Next
                    End With
                    ' Index 0 is now the title just run; selecting it reloads its saved root and
                    ' omit paths into the pickers.
                    .SelectedIndex = 0
                End With
                '
                '
                GP_SetEnabled(True)
                STS_STATUS.Text = "タイトル、ルートフォルダ、キーワード等を指定して「処理開始」をクリックして下さい。"
                ' Marks titles and options to be written to My.Settings when the form closes.
                g_swUpdate = True              'レジストリ更新キーフラグ
                '
                If intTblOFSMax < g_tblSourceRowMax Then    '想定件数MAX以上か
                    ' intTblOFSMax < g_tblSourceRowMax means some rows did not fit; the message
                    ' gives g_tblSourceRowMax + 1, the full count.
                    Call MessageBox2.DialogShow(Me, _
                                                "実際の件数は、" & (g_tblSourceRowMax + 1).ToString & "件です。" & ControlChars.NewLine & _
                                                "※Excelの収容限度を超えました。", _
                                                "C++キーワード使用一覧作成", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
                End If
                '
            End If
        End If
        '
    End Sub

    ''' <summary>
    ''' Copies the form into the search fields and gathers every problem into one message; returns
    ''' True only when there is none. GP_OK_Click and the search functions rely on what is set here,
    ''' such as g_strRootPathName, g_tblKeyword and g_tblOmitFolder.
    ''' </summary>
    Private Function FP_CheckForm() As Boolean
        '
        FP_CheckForm = False
        '
        Dim strErrMSG As String = String.Empty        'エラーMSG
        '
        'システムタイトルの存在チェック
        g_strSystemTitle = String.Empty & CBO_SYSTEM_TITLE.Text.Trim
        If g_strSystemTitle.Length = 0 Then
            Call GP_AppendMessage(strErrMSG, "「システムタイトル」が入力されていません。")
        End If
        '
        'ルートパス名が未指定ではないか
        Dim strREC As String
        ' The root picker supplies its own error text, and the root path is taken only when that
        ' text is empty.
        strREC = CCN_TXT_PATHNAME.ErrMSG
        If strREC.Length <> 0 Then
            Call GP_AppendMessage(strErrMSG, strREC)
        Else
            g_strRootPathName = CCN_TXT_PATHNAME.PathName
        End If
        '
        'コメント無視の有無
        g_blnOmitComment = CHK_OMIT_COMMENTS.Checked
        '
        '大文字小文字を区別するか否か
        g_blnCase = CHK_CASE.Checked
        '
        '正規表現を使うか否か
        g_blnRegex = CHK_REGEX.Checked
        '
        '前後の行も抽出するか否か
        g_blnPrevNext = CHK_PREV_NEXT.Checked
        '
        'テーブル定義
        Dim intCNT As Integer = 0
        Dim intCNT2n As Integer = -1
        ' tblKeyword keeps the typed text in step with g_tblKeyword. Both grow by ReDim Preserve
        ' for each non-empty cell, and empty cells are skipped.
        Dim tblKeyword(intCNT2n) As String
        ReDim g_tblKeyword(intCNT2n)
        Dim strREC2 As String
        Do While intCNT < DGV_KEYWORDS.Rows.Count
            ' Concatenating with String.Empty turns a Nothing cell value into an empty string.
            strREC2 = String.Empty & DGV_KEYWORDS.Rows(intCNT).Cells(0).Value
            If strREC2.Length > 0 Then
                intCNT2n += 1
                ReDim Preserve g_tblKeyword(intCNT2n)
                ReDim Preserve tblKeyword(intCNT2n)
                tblKeyword(intCNT2n) = strREC2
                ' Plain search keywords are upper-cased when case is ignored; a regular expression
                ' ignores case through RegexOptions.IgnoreCase and keeps its text, since
                ' upper-casing turns escapes such as \d into their opposites. tblKeyword keeps the
                ' typed text for the footer display.
                If g_blnCase = False AndAlso g_blnRegex = False Then
                    g_tblKeyword(intCNT2n) = strREC2.ToUpper
                Else
                    g_tblKeyword(intCNT2n) = strREC2
                End If
            End If
            intCNT += 1
        Loop
        '検索キーワードの存在チェック
        If intCNT2n < 0 Then
            Call GP_AppendMessage(strErrMSG, "「検索キーワード」が指定されていません。")
        Else
            ' The display string starts with the first keyword, and each later one is added with "
            ' | " only if the total stays within 128 characters. Example: "abc" then "de" gives
            ' "abc | de", length 8. A keyword that would pass 128 is left out, but a shorter one
            ' after it may still fit.
            g_strDispKeyword = tblKeyword(0)
            intCNT = 1
            Const bytConcatNext As Byte = 128         '連結キーワードVBAテーブル用の制限オーバーを避ける
            Dim intCnt3 As Integer
            ' For each keyword from the second on, the inner loop looks for an equal earlier one.
            ' If intCnt3 is still below intCNT after the loop, a match was found.
            Do While intCNT <= g_tblKeyword.GetUpperBound(0)
                intCnt3 = 0
                Do While intCnt3 < intCNT
                    ' Duplicates are compared in search form, so "abc" and "ABC" clash only when
                    ' case is ignored in a plain search. Only the first duplicate is reported, and
                    ' the check stops there.
                    If g_tblKeyword(intCnt3) = g_tblKeyword(intCNT) Then
                        Exit Do
                    End If
                    intCnt3 += 1
                Loop
                If intCnt3 < intCNT Then
                    Call GP_AppendMessage(strErrMSG, "「検索キーワード」が重複しています。")
                    Exit Do
                Else
                    If (g_strDispKeyword & " | " & tblKeyword(intCNT)).Length <= bytConcatNext Then
                        g_strDispKeyword &= " | " & tblKeyword(intCNT)
                    End If
                End If
                intCNT += 1
            Loop
        End If
        '
        '検索を除外するフォルダがルートフォルダの配下か
        g_tblOmitFolder = CCN_DGV_PATHNAME.PathName
        If g_tblOmitFolder.Length <> 0 Then
            intCNT = 0
            Do While intCNT <= g_tblOmitFolder.GetUpperBound(0)
                If g_tblOmitFolder(intCNT).StartsWith(g_strRootPathName) = False Then
                    Call GP_AppendMessage(strErrMSG, "除外フォルダ「" & g_tblOmitFolder(intCNT) & "」がルートフォルダ配下ではありません。")
                End If
                intCNT += 1
            Loop
        End If
        '
        '検索対象ファイル種別、すべてのチェックが外れていた時のエラー処理
        If CHK_SEARCH_CPP.Checked = False AndAlso CHK_SEARCH_H.Checked = False AndAlso _
           CHK_SEARCH_INL.Checked = False AndAlso CHK_SEARCH_RC.Checked = False Then
            Call GP_AppendMessage(strErrMSG, "「検索対象ファイル種別」がどれも指定されていません。")
        End If
        '
        'エラーがあった時
        If strErrMSG.Length <> 0 Then
            ' All collected problems are shown together, and the function returns False.
            Call MessageBox2.DialogShow(Me, strErrMSG, "C++キーワード使用一覧作成", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
            Exit Function
        End If
        '
        Return True        'OK
        '
    End Function

    ''' <summary>
    ''' Walks the tree depth first. For a folder not on the omit list, it checks for a cancel,
    ''' recurses into each subfolder, then searches the folder's own matching files. It returns True
    ''' when the walk finishes. It returns False on a cancel, on a False from a deeper call, or on
    ''' an exception, which leaves its message and a path in g_strFatalErrMSG.
    ''' </summary>
    Private Function FP_SubFolderProc(ByVal strPathName As String) As Boolean
        'サブフォルダあれば再帰で実行し、末端のサブフォルダでファイル群を操作する
        '終了コード：True=正常終了、False=例外終了
        '
        Dim swOmitSub As Boolean = False            '「検索を除外するフォルダ」か否か
        Dim strSubfolder As String                  'サブフォルダ名（追加）
        ' The part of the path below the root. Example: root R and path R & "lib\" give "lib\";
        ' the root itself gives an empty string.
        strSubfolder = strPathName.Substring(g_strRootPathName.Length)
        If g_tblOmitFolder IsNot Nothing Then
            ' A folder on the omit list is matched by exact string equality. It is skipped with
            ' its whole subtree and returns True, so the walk goes on.
            If Array.IndexOf(g_tblOmitFolder, strPathName) >= 0 Then
                swOmitSub = True
            End If
        End If
        If swOmitSub = False Then
            STS_STATUS.Text = CCN_TXT_PATHNAME.GetDispPathName(strPathName, g_intStatusLength) & " 処理中．．．．"
            StatusStrip1.Refresh()
            ' DoEvents lets a Cancel click or Esc run and set g_swPrintCancel before it is tested
            ' below.
            Application.DoEvents()
            If g_swPrintCancel = True Then
                If MessageBox2.DialogShow(Me, _
                                          "「処理中断」がクリックされました。" & ControlChars.NewLine & _
                                          "現在の処理をキャンセルしますか？" & ControlChars.NewLine & _
                                          ControlChars.NewLine & _
                                          "「いいえ」を選ぶと処理続行されます。", _
                                          "C++キーワード使用一覧作成", MessageBoxButtons.YesNo, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Yes Then
                    ' Yes ends with the default False, which every caller up the chain passes on.
                    ' GP_OK_Click then writes any rows collected so far.
                    Exit Function       'No-Good
                Else
                    ' No clears the request, and the walk continues from this folder.
                    g_swPrintCancel = False
                    Me.Focus()          'Mono gives the focus back to the disabled BTN_OK.
                    Application.DoEvents()
                End If
            End If
            '
            Dim strREC As String = String.Empty
            Try
                ' Subfolders are handled before this folder's files. Each path gets a trailing
                ' separator, so strSubfolder and omit matching see one form.
                Dim arDirSubs As String() = IO.Directory.GetDirectories(strPathName)
                Dim intCNT As Integer = 0
                Do While intCNT < arDirSubs.Length
                    '
                    strREC = arDirSubs(intCNT)
                    If FP_SubFolderProc(FP_GET_PathWithYenSign(strREC)) = False Then  '再帰実行(エラーはFalseで戻る)
                        Exit Function   'No-Good
                    End If
                    '
                    intCNT += 1
                    '
                Loop
                ' ファイル名の取得
                g_strProgramId = strSubfolder
                '
                Dim arDirFiles As String() = IO.Directory.GetFiles(strPathName, "*", IO.SearchOption.TopDirectoryOnly)
                Dim intCNT2 As Integer = 0
                '
                Dim strFileNameUCase As String       '大文字にしたファイル名
                Do While intCNT2 < arDirFiles.Length
                    '
                    strREC = arDirFiles(intCNT2)
                    ' Extensions are matched on the upper-cased full path, so letter case does not
                    ' matter. Example: "Main.Cpp" ends with ".CPP" and is searched when the C++
                    ' box is checked.
                    strFileNameUCase = strREC.ToUpper
                    If (g_blnSearchCpp = True AndAlso _
                            (strFileNameUCase.EndsWith(".CPP") OrElse _
                             strFileNameUCase.EndsWith(".CXX") OrElse _
                             strFileNameUCase.EndsWith(".C"))) OrElse _
                        (g_blnSearchH = True AndAlso _
                            (strFileNameUCase.EndsWith(".HPP") OrElse _
                             strFileNameUCase.EndsWith(".HXX") OrElse _
                             strFileNameUCase.EndsWith(".H"))) OrElse _
                        (g_blnSearchInl = True AndAlso strFileNameUCase.EndsWith(".INL")) OrElse _
                        (g_blnSearchRc = True AndAlso _
                            (strFileNameUCase.EndsWith(".RC") OrElse _
                             strFileNameUCase.EndsWith(".RC2"))) Then
                        ' Any exception while reading or searching a file reaches the Catch below,
                        ' including one from an invalid regular expression.
                        If FP_SrcFileProc(strREC) = False Then
                            Exit Function   'No-Good
                        End If
                    End If
                    intCNT2 += 1
                    '
                Loop
                '
                Return True
                '
            Catch ex As Exception
                ' The message gives the exception text and the last folder or file taken, and the
                ' function then returns False.
                g_strFatalErrMSG = ex.Message & ControlChars.NewLine & strREC

            End Try

        Else
            Return True
        End If
        '
    End Function

    ''' <summary>
    ''' Searches one file line by line. It appends a sheet-1 row for each matching line and then one
    ''' sheet-2 row with the file's hit count. Block-comment state and the function currently open
    ''' are carried across lines. The only return is True; failures surface as exceptions to
    ''' FP_SubFolderProc.
    ''' </summary>
    Private Function FP_SrcFileProc(ByVal strFileName As String) As Boolean
        '
        Dim arField(g_cnsFldCnt) As Object            'テーブルのエントリ
        Dim arField2(g_cnsFldCnt2) As Object           'テーブル２のエントリ
        'ファイルから情報取得
        Dim objFile As New System.IO.FileInfo(strFileName)
        ' Columns A and B are the same for every row of this file, so they are set once; arField
        ' is then cloned for each hit.
        arField(0) = g_strProgramId
        arField(1) = objFile.Name
        arField2(0) = g_strProgramId
        arField2(1) = objFile.Name
        '
        'ファイルを１行ずつ読み込み、キーワードがあればテーブルに登録
        Dim stReadFile As IO.FileStream = New IO.FileStream(strFileName, IO.FileMode.Open, IO.FileAccess.Read)
        'データ取り込み
        Dim btArr As Byte()
        Try
            ' The whole file is read into one byte array; an empty file gives a zero-length array
            ' and one empty line.
            ReDim btArr(CInt(stReadFile.Length - 1))
            stReadFile.Read(btArr, 0, btArr.Length)
            '
        Finally
            stReadFile.Close()                                              'ファイルクローズ
        End Try
        ' FP_GetCode supplies the Encoding used to decode the bytes. Splitting on Lf leaves a
        ' trailing Cr on CrLf lines; Trim removes it from strTAG1, while strBUF keeps it.
        Dim arINBUF As String() = FP_GetCode(btArr).GetString(btArr).Split(ControlChars.Lf)                    'ファイル内容を１行単位に配列セット
        Dim intCNT As Integer = 0                                      'ファイル繰り返しインデックス
        Dim intCNT2 As Integer
        Dim intIDX As Integer                                           '検索インデックス
        Dim intINBUFMAX As Integer = arINBUF.GetUpperBound(0)
        Dim intLINENO As Integer = 0
        Dim intFoundCount As Integer = 0                               'キーワード発見数
        ' -1 means no open brace. Once a function is being tracked, each "{" adds one and each "}"
        ' subtracts one.
        Dim intNESTED_LEVEL As Integer = -1                            'ブロックのネストレベル
        ' Index of the line where the current function header's ")" was found; 9999999 stands for
        ' none.
        Dim intAddCloseBraceLINENO As Integer = 9999999                    '行No
        ' Carries the open-block-comment state from line to line through FP_OmitComment.
        Dim blnCommentBegin As Boolean = False                      '複数行コメント開始中か？
        Dim blnBlankLine As Boolean                                'ブランク行と判断されたか
        Dim swOmitBLine As Boolean                                  '本行は無視するか
        Dim strTAG1 As String                                       '
        Dim strDetail As String                                     'コメント削除加工後行String
        Dim strIFBUF As String = String.Empty
        Dim strBUF As String                                '現在の行
        Dim strOldBUF As String = String.Empty              '１つ前の行
        Dim strNewBUF As String = String.Empty              '１つ後の行
        Dim strREC As String                                        '
        Dim chrHead As String
        Dim strSRCH_KEYWORD_FunctionName As String = String.Empty   '検索キーワードを含んでいるfunction_partを保存
        '
        Do While intCNT <= intINBUFMAX
            '
            intLINENO = intCNT + 1                          'カレントファイル行(初期値=1)
            strBUF = arINBUF(intCNT)                        'カレントファイル内容
            strDetail = String.Empty
            strTAG1 = strBUF.Trim.ToUpper                   'カレントファイル内容をTrimして大文字にしたもの
            '行ごとコメント解説行は無視すデータ抽出は行わない
            blnBlankLine = strTAG1.Length = 0 OrElse (blnCommentBegin = False AndAlso strTAG1.StartsWith("//"))
            'コメント行の処理をどうするかは後で判断する
            swOmitBLine = True
            'コメント無視かつ空行（削除後に全く無かった）行の時、キーワードカウントしない
            If blnBlankLine = True AndAlso g_blnOmitComment = True Then
                ' Despite its name, swOmitBLine True means the line is searched. It turns False
                ' for blank lines when comments are ignored, for empty lines always, and for lines
                ' holding only comment text when comments are ignored.
                swOmitBLine = False
            ElseIf strTAG1.Length = 0 Then                  'コメント消し前の内容も空行なので、当然キーワードカウントの対象外
                swOmitBLine = False
            Else                                            'コメント消し前の内容が空でなかった場合の処理
                strDetail = FP_OmitComment(strBUF, blnCommentBegin)               '/**/、//を削除したものを取得
                If g_blnOmitComment = True AndAlso strDetail.Length = 0 Then     '有効無効分け、strDetailが空か
                    swOmitBLine = False
                End If
            End If
            '判定に影響ない空白を補完する
            If swOmitBLine = True Then
                ' The padding keeps strDetail non-empty, so Substring(0, 1) below cannot fail when
                ' comment stripping left nothing. An example is a line lying wholly inside a block
                ' comment while comments are not ignored.
                strDetail &= Space(1)
                '
                '前後行を取って置く(One by One)
                If intCNT < intINBUFMAX Then
                    ' strNewBUF is the next raw line, or empty on the last line. It is used only
                    ' for the context text.
                    strNewBUF = arINBUF(intCNT + 1)
                Else
                    strNewBUF = String.Empty
                End If
                ' Function tracking is skipped for blank lines, which at this point means // lines
                ' while comments are kept.
                If blnBlankLine = False Then   'ブランク行でない時
                    '"function_part"の取得(記録)
                    '１文字目が空白、タブ、"{"以外の時に対する処理
                    chrHead = strDetail.Substring(0, 1)
                    ' A line whose first character is not a space, tab or { may be a function
                    ' header, and the text before its first ( is the candidate name. Example: "int
                    ' main(void)" gives "int main".
                    If chrHead <> Space(1) AndAlso chrHead <> vbTab AndAlso chrHead <> "{" Then
                        intCNT2 = InStr(1, strDetail, "(", CompareMethod.Text)    'カッコ開き位置
                        'カッコ開きまでの文字列を関数名とする
                        '　ex) LRESULT CALLBACK  MainWndProc(HWND hWnd, UINT message,
                        If intCNT2 > 1 Then    'カッコ開きが2文字目以降にある
                            chrHead = strDetail.Substring(0, (intCNT2 - 1))
                            Dim swComment As Boolean = blnCommentBegin
                            ' From this line on, looks for a line whose comment-stripped text has
                            ' a ) after its first character and either contains { or is followed
                            ' by a raw line starting with {. The first such line confirms the
                            ' name. The scan works on its own copy of the comment state.
                            For intCNT2 = intCNT To intINBUFMAX
                                strIFBUF = FP_OmitComment(arINBUF(intCNT2), swComment)   '/**/、//を削除したものを取得
                                intIDX = InStr(1, strIFBUF, ")", CompareMethod.Text)
                                If intIDX > 1 Then                          'カッコ閉じがある
                                    If strIFBUF.Contains("{") OrElse _
                                       (intCNT2 < intINBUFMAX AndAlso arINBUF(intCNT2 + 1).StartsWith("{")) Then
                                        strSRCH_KEYWORD_FunctionName = chrHead
                                        ' Brace counting restarts at -1 for the function just
                                        ' found.
                                        intAddCloseBraceLINENO = intCNT2
                                        intNESTED_LEVEL = -1     'ネストレベル初期化
                                        Exit For
                                    End If
                                End If
                            Next
                        End If
                        '"function_part"終了[]
                    End If
                    'functionあるとき、対象ファイルの末尾まで{}のレベルを追う
                    If strSRCH_KEYWORD_FunctionName.Length <> 0 Then
                        intIDX = 0
                        ' Counts every { and } in the searched text of this line, the header line
                        ' included.
                        Do While intIDX < strDetail.Length
                            Select Case strDetail.Substring(intIDX, 1)
                                Case "{"
                                    intNESTED_LEVEL += 1                    '開く
                                Case "}"
                                    intNESTED_LEVEL -= 1                    '閉じる
                            End Select
                            intIDX += 1
                        Loop
                        ' Back at -1 on a line after the header line means the body has closed, so
                        ' the name is cleared. Example: header at index 9, "{" at 10 brings the
                        ' level to 0, "}" at 20 brings it to -1, and 20 is after 9, so the name
                        ' ends there.
                        If intNESTED_LEVEL < 0 Then                         'ブレースのペアが取れた時
                            If intCNT > intAddCloseBraceLINENO Then    '関数定義行より後の時
                                strSRCH_KEYWORD_FunctionName = String.Empty   'ファンクション終了
                                intAddCloseBraceLINENO = 9999999           'ネストレベル超過初期値
                            End If
                        End If
                    End If
                    'ブレースペア終了
                End If
                '
                If g_blnOmitComment = False Then
                    ' With comments kept, the raw line is searched and stored instead of the
                    ' stripped one, so matches inside comments count.
                    strDetail = strBUF & Space(1)     '空白を補う
                End If
                '判定
                Dim swSRCH_KEYWORD_RECORD As Boolean = False    '判定結果
                Dim intNEXT_IDX As Integer = 0                  '0～Keywordsカウントアップ
                '
                If g_blnRegex = False Then                      '正規表現を使わない時
                    If g_blnCase = True Then                '大文字小文字を区別する時
                        ' Contains is an ordinal, case-sensitive test against the keywords as
                        ' typed.
                        strIFBUF = strDetail                    'そのままの大文字小文字（Keywordも同じまま）で比較する
                        '
                        '検索キーワードサーチ
                        Do While intNEXT_IDX <= g_tblKeyword.GetUpperBound(0)
                            If strIFBUF.Contains(g_tblKeyword(intNEXT_IDX)) Then
                                swSRCH_KEYWORD_RECORD = True
                                Exit Do
                            End If
                            '
                            intNEXT_IDX += 1
                            '
                        Loop
                        '
                    Else
                        ' Case is ignored by upper-casing the line, to match the keywords that
                        ' FP_CheckForm upper-cased.
                        strIFBUF = strDetail.ToUpper            '大文字にしてから判定（Keywordも既に大文字にしてある）
                        '
                        '検索キーワードサーチ
                        Do While intNEXT_IDX <= g_tblKeyword.GetUpperBound(0)
                            If strIFBUF.Contains(g_tblKeyword(intNEXT_IDX)) Then
                                swSRCH_KEYWORD_RECORD = True
                                Exit Do
                            End If
                            '
                            intNEXT_IDX += 1
                            '
                        Loop
                        '
                    End If
                Else
                    If g_blnCase = True Then
                        '大文字小文字を区別する
                        Do While intNEXT_IDX <= g_tblKeyword.GetUpperBound(0)
                            ' Each keyword is used as a regular expression pattern. The first one
                            ' that matches anywhere in the line marks it.
                            If Regex.IsMatch(strDetail, g_tblKeyword(intNEXT_IDX), RegexOptions.None) Then
                                swSRCH_KEYWORD_RECORD = True
                                Exit Do
                            End If
                            intNEXT_IDX += 1
                        Loop
                    Else
                        '大文字小文字を区別しない
                        Do While intNEXT_IDX <= g_tblKeyword.GetUpperBound(0)
                            If Regex.IsMatch(strDetail, g_tblKeyword(intNEXT_IDX), RegexOptions.IgnoreCase) Then
                                swSRCH_KEYWORD_RECORD = True
                                Exit Do
                            End If
                            intNEXT_IDX += 1
                        Loop
                    End If
                End If
                '登録
                If swSRCH_KEYWORD_RECORD = True Then
                    '登録件数カウントアップ
                    intFoundCount += 1
                    '
                    'シート１へ展開する行データ
                    arField(2) = intLINENO
                    ' Empty when the line lies outside any tracked function.
                    arField(3) = strSRCH_KEYWORD_FunctionName               'function_part
                    If g_blnPrevNext = True Then    '対象行の前後の行も抽出する(One by One)
                        ' With context on, the stored text is the previous kept line, this line
                        ' and the next raw line, joined by Lf; an empty neighbour is left out.
                        ' Column E wraps in this mode so the lines show.
                        strREC = String.Empty
                        If strOldBUF.Length <> 0 Then
                            strREC = strOldBUF & ControlChars.Lf
                        End If
                        strREC &= strDetail
                        If strNewBUF.Length <> 0 Then
                            strREC &= ControlChars.Lf & strNewBUF
                        End If
                    Else                   '対象行のみ抽出する
                        strREC = strDetail
                    End If
                    '
                    If strREC.Length > g_cnsCellMaxChars Then
                        ' Longer text is cut to 906 characters plus "....", exactly
                        ' g_cnsCellMaxChars. Example: a 1000-character line stores its first 906
                        ' characters and the dots.
                        arField(4) = strREC.Substring(0, g_cnsCellMaxChars - 4) & "...."
                    Else
                        arField(4) = strREC
                    End If
                    g_tblSourceRowMax += 1
                    ReDim Preserve g_tblSourceRow(g_tblSourceRowMax)
                    ' Clone gives the table its own array, since arField is reused for the next
                    ' hit.
                    g_tblSourceRow(g_tblSourceRowMax) = arField.Clone
                    '
                End If
                '
                If g_blnPrevNext = True Then
                    ' strOldBUF is updated only for searched lines. With skipped lines in between,
                    ' it holds the last searched line rather than the one directly above.
                    strOldBUF = strBUF               '前の行の入替え(One by One)
                End If
            End If
            '
            intCNT += 1
            '
        Loop
        'テーブル２へ発見数をセット
        arField2(2) = intFoundCount
        ' Every searched file adds a sheet-2 row, including files with zero hits.
        g_tblSourceRow2Max += 1
        ReDim Preserve g_tblSourceRow2(g_tblSourceRow2Max)
        g_tblSourceRow2(g_tblSourceRow2Max) = arField2.Clone
        '
        Return True     'OK
        '
    End Function

    Private Function FP_OmitComment(ByVal strREC As String, _
                                    ByRef swCommentBegin As Boolean) As String
        'コメント削除し取得
        '
        Dim intPNT As Integer = 1       '文字列を走査する位置を格納するすうじ　初期値=開始位置
        Dim intPNT1 As Integer
        Dim intPNT2 As Integer
        Dim intPNT_C As Integer         '//の位置
        Dim strREC_NEW As String = String.Empty
        Do While intPNT <= strREC.Length
            '複数行コメント開始中か
            If swCommentBegin = True Then
                '/*がなくて*/を探す/
                intPNT2 = InStr(intPNT, strREC, "*/", CompareMethod.Text)
                If intPNT2 >= intPNT Then         '*/が見つかった
                    intPNT = intPNT2 + 2
                    swCommentBegin = False
                Else                                        '行終わりまで*/がなかった
                    'これ全退避対象
                    Exit Do
                End If
            Else
                '複数行コメント開始中でない
                intPNT1 = InStr(intPNT, strREC, "/*", CompareMethod.Text)
                '
                '残り文字列に/*行末に//もなかった
                intPNT_C = InStr(intPNT, strREC, "//", CompareMethod.Text)
                If intPNT1 < intPNT AndAlso intPNT_C < intPNT Then
                    If intPNT = 1 Then
                        strREC_NEW = strREC      '/* //が始めになかった場合
                    Else
                        'intPNT～末尾までtmp_newに追加して終了
                        strREC_NEW &= strREC.Substring(intPNT - 1, strREC.Length - intPNT + 1)
                    End If
                    Exit Do
                ElseIf intPNT1 < intPNT AndAlso intPNT_C >= intPNT Then
                    'intPNT～//までtmp_newに追加して終了
                    strREC_NEW &= strREC.Substring(intPNT - 1, intPNT_C - intPNT)
                    Exit Do
                ElseIf intPNT_C < intPNT AndAlso intPNT1 >= intPNT Then
                    '残りに/*があり、//がない
                    strREC_NEW &= strREC.Substring(intPNT - 1, intPNT1 - intPNT)
                    intPNT = intPNT1 + 2
                    swCommentBegin = True
                ElseIf intPNT_C < intPNT1 Then
                    ' Both are found with // first: the text before // is kept and the rest is
                    ' comment.
                    strREC_NEW &= strREC.Substring(intPNT - 1, intPNT_C - intPNT)
                    Exit Do
                Else
                    strREC_NEW &= strREC.Substring(intPNT - 1, intPNT1 - intPNT)
                    intPNT = intPNT1 + 2
                    swCommentBegin = True
                End If

            End If

        Loop
        ' An empty input line returns an empty string and leaves the state as it was.
        Return strREC_NEW
        '
    End Function

    ''' <summary>
    ''' Leaves the workbook with exactly two sheets, formats both through the sheet routines, and
    ''' ends with sheet 1 active.
    ''' </summary>
    Private Sub GP_SetUpSheet(ByRef objExcel As Object, _
                              ByRef objWBK As Object, _
                              ByRef objSH1 As Object, _
                              ByRef objSH2 As Object)
        'Worksheets(3)以降を削除し、Worksheets(2)も無ければ追加する
        '＞Worksheetsの設定
        Dim intIDX As Integer = objWBK.Worksheets.Count
        'Warning対策変数
        objExcel.DisplayAlerts = False
        ' Sheets are deleted from the last down to index 3, so each deletion leaves the lower
        ' indexes unchanged. DisplayAlerts is off so Excel asks for no confirmation.
        Do While intIDX >= 3
            objWBK.Worksheets(intIDX).Delete()
            intIDX -= 1
        Loop
        If objWBK.Worksheets.Count = 1 Then
            objWBK.Worksheets.Add(After:=objWBK.Worksheets(1))
        End If
        '各ワークシートの存在を保証する
        objSH1 = objWBK.Worksheets(1)           'オーナーWorksheets : 変更により作り方は色々
        objSH2 = objWBK.Worksheets(2)           'オーナーWorksheets : 変更により作り方は色々
        'シートの書式（今回必要な部分だけ）をここで一度に決めてから、シート名を指定する
        Dim intOldReference As Integer
        intOldReference = objExcel.ReferenceStyle
        ' R1C1 style is set while the sheets are set up, because the conditional-format formulas
        ' added there use R1C1 references such as R[-1]C1. The previous style is restored
        ' afterwards.
        objExcel.ReferenceStyle = -4150S        'Excel上での行数表記 = xlR1C1
        GP_SetUpSheet1(objExcel, objSH1)
        GP_SetUpSheet2(objExcel, objSH2)
        '
        If objExcel.ReferenceStyle <> intOldReference Then
            objExcel.ReferenceStyle = intOldReference
        End If
        '最後にシート１を選択しておく
        objSH1.Activate
        ' Alerts come back on only after all setup is done.
        objExcel.DisplayAlerts = True
    End Sub

    ''' <summary>
    ''' Formats sheet 1 for the hit rows: font, width and alignment for columns A to E, a heading
    ''' row with a filter, borders between groups, frozen headings, the sheet name and the print
    ''' layout.
    ''' </summary>
    Private Sub GP_SetUpSheet1(ByVal objExcel As Object, ByVal objSH1 As Object)
        ''シート１書式設定
        With objSH1
            .Activate()                         'これ自体はVBAでは必要ないがセル操作反映のため
            '全列共通フォント
            With .Cells.Font
                .Name = "ＭＳ ゴシック"
                .FontStyle = "標準"
                .Size = 9
            End With
            '列単位に書式設定
            With .Columns("$A:$A")
                .ColumnWidth = 40               'A列幅(ボーダー同士の間隔)
                ' Text format keeps folder and file names from being read as numbers or dates.
                .NumberFormatLocal = "@"        '書式：文字列
                .HorizontalAlignment = -4131S   'Excelのオート（数値:右、文字列:左）の上書き  "-4131"は左詰め
                .VerticalAlignment = -4108S     '上下中央
            End With
            With .Columns("$B:$B")
                .ColumnWidth = 20               'B列幅(ボーダー同士の間隔)
                .NumberFormatLocal = "@"        '書式：文字列
                .HorizontalAlignment = -4131S   'Excelのオート（数値:右、文字列:左）の上書き  "-4131"は左詰め
                .VerticalAlignment = -4108S     '上下中央
            End With
            With .Columns("$C:$C")              'C列
                .ColumnWidth = 6                'C列幅(ボーダー同士の間隔)
                .NumberFormatLocal = "#,##0;[赤]-#,##0"     '書式
                .HorizontalAlignment = -4152S   'Excelのオート（数値:右、文字列:左）の上書き  "-4152"は右詰め
                .VerticalAlignment = -4108S     '上下中央
            End With
            With .Columns("$D")
                .ColumnWidth = 30
                .NumberFormatLocal = "@"        '書式：文字列
                .HorizontalAlignment = -4131S   'Excelのオート（数値:右、文字列:左）の上書き  "-4131"は左詰め
                .VerticalAlignment = -4108S     '上下中央
            End With
            With .Columns("$E")
                .ColumnWidth = 96               'E列幅(ボーダー同士の間隔)
                .NumberFormatLocal = "G/標準"   'オートに
                .HorizontalAlignment = -4131S   'Excelのオート（数値:右、文字列:左）の上書き  "-4131"は左詰め
                .VerticalAlignment = -4108S     '上下中央
                ' In context mode column E holds several lines joined by Lf, so wrapping is turned
                ' on.
                If g_blnPrevNext = True Then
                    .WrapText = True
                End If
            End With
            '1行目セット(項目名)
            .Range("$A$1").Value = "サブフォルダ名"
            .Range("$B$1").Value = "ファイル名"
            .Range("$C$1").Value = "行"
            .Range("$D$1").Value = "関数名"
            .Range("$E$1").Value = "内容"
            '1行目書式設定
            With .Range("$A$1:$E$1")            '見出しのデザイン
                .NumberFormatLocal = "@"
                .HorizontalAlignment = -4108S   '中央付け
                .VerticalAlignment = -4108S     '中央付け
                With .Font
                    .Name = "ＭＳ Ｐゴシック"
                    .FontStyle = "標準"
                    .Size = 9
                    .ColorIndex = 5
                End With        '項目名ボーダーの有り方
                With .Borders(9S)               'xlEdgeBottom
                    .LineStyle = 1S             '実線
                    .Weight = 2S                '細線
                    .ColorIndex = -4105S        '自動
                End With
                With .Borders(11S)              'xlInsideVertical
                    .LineStyle = 1S             '実線
                    .Weight = 1S                '極細線
                    .ColorIndex = -4105S        '自動
                End With
                .Interior.ColorIndex = 36                       '背景色
                .Interior.Pattern = 1S                          'xlSolid
                .Interior.PatternColorIndex = -4105S            'Automatic
                '自動フィルタ
                .AutoFilter()                   '見出しに自動フィルタ追加
            End With
        End With
        '
        GP_SetFormatConditions1(objSH1)
        '
        'オートフィット
        If g_blnPrevNext = True Then
            objSH1.Rows.AutoFit()
        End If
        'フリーズパネル設定
        objSH1.Range("A2").Select()
        ' FreezePanes acts on the active window, so the sheet is activated at the start and A2 is
        ' selected here; the heading row then stays in view.
        objExcel.ActiveWindow.FreezePanes = True
        'シート名
        objSH1.Name = "特定キーワード使用一覧"
        '
        GP_SetPageSetup_Sheet1(objExcel, objSH1)
        '
    End Sub

    ''' <summary>
    ''' Adds one conditional format over A:E that draws a top border where a row starts a new group.
    ''' In R1C1, RC1&lt;&gt;R[-1]C1 compares column A of this row with the row above. Example: if
    ''' row 5 has folder lib\ and row 4 has src\, row 5 gets the border. With CHK_SEPARATE_MODULE
    ''' checked, a change of file name in column B also starts a group.
    ''' </summary>
    Private Sub GP_SetFormatConditions1(ByVal objSH1 As Object)
        'ソース初期化
        With objSH1
            ' Old conditional formats are deleted first, so FormatConditions(1) below is the one
            ' just added.
            .Cells.FormatConditions.Delete()
            With .Columns("$A:$E")
                If CHK_SEPARATE_MODULE.Checked = True Then
                    With .FormatConditions
                        .Add(Type:=2S, Formula1:="=OR(RC1<>R[-1]C1,RC2<>R[-1]C2)")       '単位分別表示
                    End With
                Else
                    With .FormatConditions
                        .Add(Type:=2S, Formula1:="=RC1<>R[-1]C1")     'フォルダ名単位別表示
                    End With
                End If
                With .FormatConditions(1).Borders(-4160S)       'xlTop
                    .LineStyle = 1S             '実線
                    .Weight = 2S                '細線
                    .ColorIndex = -4105S        '自動
                End With
            End With
        End With
    End Sub

    ''' <summary>
    ''' Print layout for sheet 1: the heading row is repeated on each page, columns A to E are
    ''' printed landscape on A4, and the sheet is scaled to one page wide with no limit on height.
    ''' Any PageSetup error is ignored so the output is kept.
    ''' </summary>
    Private Sub GP_SetPageSetup_Sheet1(ByVal objExcel As Object, ByVal objSH1 As Object)
        'ソース初期化
        With objSH1

            Try
                With .PageSetup
                    .PrintTitleRows = "$1:$1"                           'タイトル行設定
                    .PrintTitleColumns = ""                             'タイトル列設定
                    .PrintArea = "$A:$E"                               'A:E：当該列範囲
                    .CenterHeader = "&""ＭＳ Ｐゴシック""&B&11 C++キーワード使用一覧"
                    ' &P and &N print the page number and the page count.
                    .CenterFooter = "&""ＭＳ ゴシック""&9 - &P / &N -"
                    .RightFooter = ""
                    '余白
                    .LeftMargin = objExcel.InchesToPoints(0.2)         '左余白
                    .RightMargin = objExcel.InchesToPoints(0.2)        '右余白
                    .TopMargin = objExcel.InchesToPoints(0.68)          '上余白[0.58]→[0.68]
                    .BottomMargin = objExcel.InchesToPoints(0.35)       '下余白
                    .HeaderMargin = objExcel.InchesToPoints(0.48)       '上部余白[0.51]→[0.48]
                    .FooterMargin = objExcel.InchesToPoints(0.22)       '下部余白[0.31]→[0.22]
                    .PrintHeadings = False                          '行列番号印刷しない
                    .PrintGridlines = True                         '枠線印刷する
                    .CenterHorizontally = True                      '水平方向中央
                    .CenterVertically = False                       '垂直方向中央  ※ヘッダーあり、フッターあり
                    .Orientation = 2S                               '横=2
                    .Draft = False                                  '下書きしない
                    .PaperSize = 9S                                 'A4=使用
                    .FirstPageNumber = -4105S                       'xlAutomatic
                    ' Zoom must be False for the FitToPages settings to apply. FitToPagesTall
                    ' False leaves the number of pages down the sheet free.
                    .Zoom = False                                   '倍率指定
                    .FitToPagesWide = 1                             '次でページ数指定するため
                    .FitToPagesTall = False                         '見出しを含めた全体縦ページ数（印刷項目の数値ページ数満たなくても次のページへ）
                End With
            Catch ex As Exception
            End Try
        End With
    End Sub


    ''' <summary>
    ''' Formats sheet 2, one row per searched file with folder, file name and hit count. It uses the
    ''' same heading style, grouping borders, frozen row and print setup as sheet 1.
    ''' </summary>
    Private Sub GP_SetUpSheet2(ByVal objExcel As Object, ByVal objSH2 As Object)
        ''シート２書式設定
        With objSH2
            .Activate()                         'これ自体はVBAでは必要ないがセル操作反映のため
            '全列共通フォント
            With .Cells.Font
                .Name = "ＭＳ ゴシック"
                .FontStyle = "標準"
                .Size = 9
            End With
            '列単位に書式設定
            With .Columns("$A:$A")
                .ColumnWidth = 50               'A列幅(ボーダー同士の間隔)
                .NumberFormatLocal = "@"        '書式：文字列
                .HorizontalAlignment = -4131S   'Excelのオート（数値:右、文字列:左）の上書き  "-4131"は左詰め
                .VerticalAlignment = -4108S     '上下中央
            End With
            With .Columns("$B:$B")
                .ColumnWidth = 30               'B列幅(ボーダー同士の間隔)
                .NumberFormatLocal = "@"        '書式：文字列
                .HorizontalAlignment = -4131S   'Excelのオート（数値:右、文字列:左）の上書き  "-4131"は左詰め
                .VerticalAlignment = -4108S     '上下中央
            End With
            With .Columns("$C:$C")              'C列
                .ColumnWidth = 8                'C列幅(ボーダー同士の間隔)
                .NumberFormatLocal = "#,##0;[赤]-#,##0"         '数値書式
                .HorizontalAlignment = -4152S   'Excelのオート（数値:右、文字列:左）の上書き  "-4152"は右詰め
                .VerticalAlignment = -4108S     '上下中央
            End With
            '1行目セット(項目名)
            .Range("$A$1").Value = "フォルダ名"
            .Range("$B$1").Value = "ファイル名"
            .Range("$C$1").Value = "発見数"
            '1行目書式設定
            With .Range("$A$1:$C$1")            '見出しのデザイン
                .NumberFormatLocal = "@"
                .HorizontalAlignment = -4108S   '中央付け
                .VerticalAlignment = -4108S     '中央付け
                With .Font
                    .Name = "ＭＳ Ｐゴシック"
                    .FontStyle = "標準"
                    .Size = 9
                    .ColorIndex = 5
                End With        '項目名ボーダーの有り方
                With .Borders(9S)               'xlEdgeBottom
                    .LineStyle = 1S             '実線
                    .Weight = 2S                '細線
                    .ColorIndex = -4105S        '自動
                End With
                With .Borders(11S)              'xlInsideVertical
                    .LineStyle = 1S             '実線
                    .Weight = 1S                '極細線
                    .ColorIndex = -4105S        '自動
                End With
                .Interior.ColorIndex = 36                       '背景色
                .Interior.Pattern = 1S                          'xlSolid
                .Interior.PatternColorIndex = -4105S            'Automatic
                '自動フィルタ
                .AutoFilter()                   '見出しに自動フィルタ追加
            End With
        End With

        GP_SetFormatConditions2(objSH2)
        'フリーズパネル設定
        objSH2.Range("A2").Select()
        objExcel.ActiveWindow.FreezePanes = True
        'シート名
        objSH2.Name = "モジュール別状況"
        '
        GP_SetPageSetup2(objExcel, objSH2)
        '
    End Sub

    ''' <summary>
    ''' Same grouping borders as sheet 1, over columns A to C, so rows with the same folder, or
    ''' folder and file, form one block.
    ''' </summary>
    Private Sub GP_SetFormatConditions2(ByVal objSH2 As Object)
        'ソース初期化
        With objSH2
            .Cells.FormatConditions.Delete()
            With .Columns("$A:$C")
                If CHK_SEPARATE_MODULE.Checked = True Then
                    With .FormatConditions
                        .Add(Type:=2S, Formula1:="=OR(RC1<>R[-1]C1,RC2<>R[-1]C2)")       '単位分別表示
                    End With
                Else
                    With .FormatConditions
                        .Add(Type:=2S, Formula1:="=RC1<>R[-1]C1")     'フォルダ名単位別表示
                    End With
                End If
                With .FormatConditions(1).Borders(-4160S)       'xlTop
                    .LineStyle = 1S             '実線
                    .Weight = 2S                '細線
                    .ColorIndex = -4105S        '自動
                End With
            End With
        End With
        '
    End Sub

    ''' <summary>
    ''' Print layout for sheet 2: portrait A4, columns A to C, otherwise as sheet 1; PageSetup
    ''' errors are ignored.
    ''' </summary>
    Private Sub GP_SetPageSetup2(ByVal objExcel As Object, ByVal objSH2 As Object)
        'ソース初期化
        With objSH2
            Try
                With .PageSetup
                    .PrintTitleRows = "$1:$1"                           'タイトル行設定
                    .PrintTitleColumns = ""                             'タイトル列設定
                    .PrintArea = "$A:$C"                              'A:C：当該列範囲
                    ' Here the bold style is given inside the font code rather than with &B.
                    .CenterHeader = "&""ＭＳ Ｐゴシック,太字""&11 C++キーワード使用一覧(管理シート)"
                    .CenterFooter = "&9- &P / &N -"
                    .RightFooter = ""
                    '余白
                    .LeftMargin = objExcel.InchesToPoints(0.196850393700787)       '左余白
                    .RightMargin = objExcel.InchesToPoints(0.196850393700787)      '右余白
                    .TopMargin = objExcel.InchesToPoints(0.669291338582677)        '上余白[0.59]→[0.669291338582677]
                    .BottomMargin = objExcel.InchesToPoints(0.35)       '下余白
                    .HeaderMargin = objExcel.InchesToPoints(0.46)     '上部余白[0.51181102362205]→[0.46]
                    .FooterMargin = objExcel.InchesToPoints(0.24)     '下部余白[0.590551181102362]→[0.24]
                    .PrintHeadings = False                          '行列番号印刷しない
                    .PrintGridlines = True                         '枠線印刷する
                    .CenterHorizontally = True                      '水平方向中央
                    .CenterVertically = False                       '垂直方向中央  ※ヘッダーあり、フッターあり
                    .Orientation = 1S                             '縦=1
                    .Draft = False                                  '下書きしない
                    .PaperSize = 9S                                 'A4=使用
                    .FirstPageNumber = -4105S                       'xlAutomatic
                    .Zoom = False                                   '倍率指定
                    .FitToPagesWide = 1                             '次でページ数指定するため
                    .FitToPagesTall = False                         '見出しを含めた全体縦ページ数（印刷項目の数値ページ数満たなくても次のページへ）
                End With
            Catch ex As Exception
            End Try
        End With
    End Sub

    Private Sub GP_Disp_DGV_OmitFolder()
        ' Hands the picker a copy, so the control and g_tblOmitFolder do not share one array.
        CCN_DGV_PATHNAME.PathName = CType(g_tblOmitFolder.Clone, String())
    End Sub

    ''' <summary>
    ''' Adds a trailing separator when it is missing. Example: with \ as separator, "src\lib"
    ''' becomes "src\lib\", and a path already ending in \ is returned unchanged.
    ''' </summary>
    Private Function FP_GET_PathWithYenSign(ByVal strPathName As String) As String
        '
        If strPathName.EndsWith(g_cnsYen) = False Then
            strPathName &= g_cnsYen
        End If
        Return strPathName
        '
    End Function

    ''' <summary>
    ''' Locks input during a run or a rebuild, or unlocks it afterwards. It covers the main panel,
    ''' the four menu items and the close box, and greys the keyword text while locked.
    ''' </summary>
    Private Sub GP_SetEnabled(ByVal blnEnabled As Boolean)
        '
        Panel1.Enabled = blnEnabled
        MNU_CLEAR_KEYWORD.Enabled = blnEnabled
        MNU_CLEAR_OMITPATH.Enabled = blnEnabled
        MNU_DELETE_TITLE.Enabled = blnEnabled
        MNU_GUIDE.Enabled = blnEnabled
        Me.ControlBox = blnEnabled      '閉じるボタン
        If blnEnabled = True Then
            DGV_KEYWORDS.DefaultCellStyle.ForeColor = Color.Black
        Else
            DGV_KEYWORDS.DefaultCellStyle.ForeColor = Color.DarkGray
        End If
        '
    End Sub

End Class
