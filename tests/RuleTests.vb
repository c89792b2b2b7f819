Imports CPPSearchKeywords

''' <summary>
''' The rules that the jobs rest on, related cases grouped.
''' </summary>
Friend Module RuleTests
    ''' <summary>
    ''' T is shorthand for the tab that separates cells in the printed sheets.
    ''' </summary>
    Private ReadOnly T As String = vbTab

    Public Sub CommentsIgnoredAndKept()
        Dim strRoot As String = MakeTree(New Dictionary(Of String, Object) From {{"c.cpp",
            "/* start foo" & vbLf & "   foo inside */ code1" & vbLf & "code2 // foo" & vbLf & "int a; /* note */ foo" & vbLf}})
        OpenForm()
        Equal(T & "c.cpp" & T & "4" & T & T & "int a;  foo ", SheetRows(Search(strRoot, "foo"), 1), "comments ignored")
        Form.CHK_OMIT_COMMENTS.Checked = False
        ' With comment skipping off, all four lines hit and the content is printed unaltered.
        Equal(String.Join("|", {"1" & T & T & "/* start foo ", "2" & T & T & "   foo inside */ code1 ", "3" & T & T & "code2 // foo ", "4" & T & T & "int a; /* note */ foo "}.Select(Function(r) T & "c.cpp" & T & r)),
              SheetRows(Search(strRoot, "foo"), 1), "comments kept")
    End Sub

    Public Sub FunctionNames()
        Dim strRoot As String = MakeTree(New Dictionary(Of String, Object) From {{"f.cpp",
            "int g = foo;" & vbLf & "int CFoo::Run(int n)" & vbLf & "{" & vbLf & "    foo();" & vbLf & "}" & vbLf & "int h = foo;" & vbLf}})
        Equal(String.Join("|", {"1" & T & T & "int g = foo; ", "4" & T & "int CFoo::Run" & T & "    foo(); ", "6" & T & T & "int h = foo; "}.Select(Function(r) T & "f.cpp" & T & r)),
              SheetRows(Search(strRoot, "foo"), 1), "function of each hit")
    End Sub

    Public Sub CaseRegexPrevNextAndCellLimit()
        Dim strRoot As String = MakeTree(New Dictionary(Of String, Object) From {
            {"m.cpp", "Foo bar" & vbLf & "foo 12" & vbLf & "nothing" & vbLf},
            {"long.cpp", "zzz" & New String("a"c, 1000) & vbLf}})
        OpenForm()
        ' fnLines reads column 2, the line number, of the first sheet, with values joined by
        ' commas.
        Dim fnLines = Function(strOut As String) SheetColumns(strOut, 1, 2)
        Equal("2", fnLines(Search(strRoot, "foo")), "case kept")
        ' Without regular expressions, "\d+" is matched as literal text, which no line contains.
        Equal("", fnLines(Search(strRoot, "\d+")), "no regular expression")
        Form.CHK_CASE.Checked = False
        Equal("1,2", fnLines(Search(strRoot, "foo")), "case ignored")
        Form.CHK_REGEX.Checked = True
        Equal("2", fnLines(Search(strRoot, "\d+")), "regular expression, case ignored")
        Equal("1,2", fnLines(Search(strRoot, "^f")), "regular expression ignores case")
        Form.CHK_CASE.Checked = True
        Equal("2", fnLines(Search(strRoot, "^f")), "regular expression, case kept")
        Form.CHK_REGEX.Checked = False
        Form.CHK_PREV_NEXT.Checked = True
        Check(Search(strRoot, "12").Contains(T & "m.cpp" & T & "2" & T & T & "Foo bar" & vbLf & "foo 12 " & vbLf & "nothing" & vbLf), "previous and next lines")
        Form.CHK_PREV_NEXT.Checked = False
        ' The 1003-character line is cut to 906 characters ("zzz" plus 903 a's) followed by
        ' "....", which gives a 910-character cell.
        Equal(T & "long.cpp" & T & "1" & T & T & ("zzz" & New String("a"c, 903)) & "....", SheetRows(Search(strRoot, "zzz"), 1), "cell cut at 910")
    End Sub

    Public Sub FileTypesExcludedFoldersAndEncodings()
        Dim tblFile As New Dictionary(Of String, Object)
        For Each strName As String In {"a.cpp", "b.CXX", "c.c", "d.hpp", "e.hxx", "f.h", "g.inl", "h.rc", "i.rc2", "j.txt", "ex/k.cpp", "ex/deep/l.cpp"}
            tblFile.Add(strName, "foo" & vbLf)
        Next
        ' The same text is stored in Shift_JIS (code page 932) and in UTF-8, so both encodings
        ' must decode to the same hit.
        tblFile.Add("sj.cpp", Text.Encoding.GetEncoding(932).GetBytes("// ソース" & vbLf & "int 日本語;" & vbLf))
        tblFile.Add("u8.cpp", Text.Encoding.UTF8.GetBytes("// ソース" & vbLf & "int 日本語;" & vbLf))
        Dim strRoot As String = MakeTree(tblFile)
        OpenForm()
        ' fnFiles reads the folder and file columns of the second sheet.
        Dim fnFiles = Function(strOut As String) SheetColumns(strOut, 2, 0, 1)
        ' sj.cpp and u8.cpp hold no foo, yet they are listed, so the second sheet names every
        ' searched file, not only files with hits. The .CXX file shows that extension case is
        ' ignored, and .txt is never searched.
        Equal("a.cpp,b.CXX,c.c,sj.cpp,u8.cpp,ex/k.cpp,ex/deep/l.cpp", fnFiles(Search(strRoot, "foo")), "C++ files")
        ' Excluding "ex", given without a slash, also drops the nested ex/deep.
        Form.CCN_DGV_PATHNAME.PathName = {strRoot & "ex"}
        Form.CHK_SEARCH_CPP.Checked = False
        For Each objCheck As CheckBox In {Form.CHK_SEARCH_H, Form.CHK_SEARCH_INL, Form.CHK_SEARCH_RC}
            objCheck.Checked = True
        Next
        Equal("d.hpp,e.hxx,f.h,g.inl,h.rc,i.rc2", fnFiles(Search(strRoot, "foo")), "other types, ex excluded")
        Form.CHK_SEARCH_CPP.Checked = True
        Equal(T & "sj.cpp" & T & "2" & T & T & "int 日本語; |" & T & "u8.cpp" & T & "2" & T & T & "int 日本語; ", SheetRows(Search(strRoot, "日本語"), 1), "Shift_JIS and UTF-8")
    End Sub

    Public Sub InputErrorsInOneWarning()
        Dim strRoot As String = MakeTree(New Dictionary(Of String, Object) From {{"a.cpp", "a" & vbLf}})
        OpenForm()
        Form.CHK_SEARCH_CPP.Checked = False
        Click(Form.BTN_OK)
        ' Every problem found goes into one warning, joined by CRLF, rather than one dialog for
        ' each.
        Equal(String.Join(vbCrLf, {"「システムタイトル」が入力されていません。", "「ルートフォルダ」が指定されていません。", "「検索キーワード」が指定されていません。", "「検索対象ファイル種別」がどれも指定されていません。"}), Messages.Last, "first warning")
        Form.CHK_SEARCH_CPP.Checked = True
        Form.CBO_SYSTEM_TITLE.Text = "T"
        Form.CCN_TXT_PATHNAME.PathName = strRoot & "none"
        Click(Form.BTN_OK)
        Equal("「ルートフォルダ」が存在しません。" & vbCrLf & "「検索キーワード」が指定されていません。", Messages.Last, "second warning")
        Form.CCN_TXT_PATHNAME.PathName = strRoot
        Form.CCN_DGV_PATHNAME.PathName = {"/elsewhere/"}
        SetKeywords("a", "b", "a")
        Click(Form.BTN_OK)
        ' The duplicate "a" is reported once, and an excluded folder outside the root is named in
        ' the warning.
        Equal("「検索キーワード」が重複しています。" & vbCrLf & "除外フォルダ「/elsewhere/」がルートフォルダ配下ではありません。", Messages.Last, "third warning")
        ' Three messages, one per click, means no click got as far as starting a run.
        Equal(3, Messages.Count, "no run started")
    End Sub

    Public Sub SetupsSavedOnCloseAndWindowKeptOnScreen()
        Settings.SystemInfo = "A" & T & "/a/" & vbCrLf & "B" & T & "/b/" & T & "/b/x/"
        Settings.FormLocation = New Point(5000, 5000)
        Dim strRoot As String = MakeTree(New Dictionary(Of String, Object) From {{"a.cpp", "foo" & vbLf}})
        OpenForm()
        ' A saved location of 5000, 5000 is off the primary screen, so the window is moved inside
        ' its working area.
        Check(Screen.PrimaryScreen.WorkingArea.Contains(Form.Location), "off-screen location centred: " & Form.Location.ToString)
        Search(strRoot, "foo")
        Click(Form.BTN_CANCEL)
        ' The run's title T goes first. A is saved with a trailing tab even though it has no
        ' excluded folder.
        Equal("T" & T & strRoot & vbCrLf & "A" & T & "/a/" & T & vbCrLf & "B" & T & "/b/" & T & "/b/x/", Settings.SystemInfo, "saved setups")
        OpenForm()
        Equal("T,A,B", String.Join(",", Form.CBO_SYSTEM_TITLE.Items.Cast(Of String)), "title list read back")
        Form.CBO_SYSTEM_TITLE.SelectedIndex = 1
        ' Reading A back, the trailing tab gives an empty excluded list.
        Equal("/a/|", Form.CCN_TXT_PATHNAME.PathName & "|" & String.Join(",", Form.CCN_DGV_PATHNAME.PathName), "setup with no excluded folder")
        Form.CBO_SYSTEM_TITLE.SelectedIndex = 2
        Equal("/b/|/b/x/", Form.CCN_TXT_PATHNAME.PathName & "|" & String.Join(",", Form.CCN_DGV_PATHNAME.PathName), "setup with an excluded folder")
    End Sub

    Public Sub SecondClickAtOnceIsIgnored()
        OpenForm()
        Clipboard.SetText("a")
        Click(Form.CMS_PASTE)
        Clipboard.SetText("b")
        ' PerformClick follows the first Click within the double-click time, so the paste of b is
        ' dropped and "a" stays.
        Form.CMS_PASTE.PerformClick()
        Equal("a", CStr(Form.DGV_KEYWORDS.Rows(0).Cells(0).Value), "second click at once")
        Click(Form.CMS_PASTE)
        Equal("b", CStr(Form.DGV_KEYWORDS.Rows(0).Cells(0).Value), "click after the double-click time")
    End Sub
End Module
