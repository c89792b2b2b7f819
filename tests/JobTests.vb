Imports CPPSearchKeywords

''' <summary>
''' One test a job of the program, through the form as the program joins it.
''' </summary>
Friend Module JobTests

    ''' <summary>
    ''' Starts the program as its start does and hands the open window to objAct, which closes it.
    ''' </summary>
    Private Sub RunProgram(ByVal objAct As Action(Of frmCPPSearchKeywords))
        ' blnClosed stays True unless the cancel click leaves the form undisposed, so the check
        ' after Run fails only when that click did not close the window.
        Dim blnClosed As Boolean = True
        ' OnTick is polled on each tick until the program's window exists and its status line
        ' carries the version, which shows start-up has finished. The tick then clears itself so
        ' the action is posted only once.
        OnTick = Sub()
                     Dim objForm = Application.OpenForms.OfType(Of frmCPPSearchKeywords).FirstOrDefault
                     ' Form_Shown writes the status text. The work runs outside the tick, so that
                     ' the timer can answer the message boxes that it shows.
                     If objForm IsNot Nothing AndAlso objForm.STS_STATUS.Text.Contains("Ver") Then
                         ' Cleared before posting, because the status test stays true on later
                         ' ticks and would otherwise queue objAct again.
                         OnTick = Nothing
                         ' BeginInvoke queues the lambda on the window's own message loop, so
                         ' objAct runs on the UI thread and can touch controls directly.
                         objForm.BeginInvoke(New MethodInvoker(
                             Sub()
                                 ' Form is set so that helpers which take no form argument, such
                                 ' as Search at 241, act on the window started by Run.
                                 Form = objForm
                                 objAct(objForm)
                                 ' No DoEvents after the close: it would take the message that ends Run.
                                 Threading.Thread.Sleep(SystemInformation.DoubleClickTime + 50)
                                 ' The wait just before this click exceeds the double-click time,
                                 ' because a second click inside it is ignored (see
                                 ' SecondClickAtOnceIsIgnored). The cancel button should then
                                 ' close the window and end Run.
                                 objForm.BTN_CANCEL.PerformClick()
                                 ' If the window survived the cancel, the failure is recorded and
                                 ' the window is closed anyway, so that Run returns instead of
                                 ' hanging the test run.
                                 If objForm.IsDisposed = False Then
                                     blnClosed = False
                                     objForm.Close()
                                 End If
                             End Sub))
                     End If
                 End Sub
        ' Run blocks until the main window closes, with no command-line arguments. All checks on
        ' the live window happen inside objAct, posted from OnTick.
        CPPSearchKeywords.My.MyProject.Application.Run(New String() {})
        Check(blnClosed, "Esc closes the window")
    End Sub

    ''' <summary>
    ''' Settings are written before the program starts, so these checks prove that start-up reads
    ''' them back into the window.
    ''' </summary>
    Public Sub StartRestoresWindowSetupsAndOptions()
        Settings.FormLocation = New Point(50, 60)
        ' Each CRLF line of SystemInfo is a title followed by tab-separated folders: the root
        ' first, then any excluded folders. Here A has root /a/ and no exclusions, and B has root
        ' /b/ excluding /b/x/.
        Settings.SystemInfo = "A" & vbTab & "/a/" & vbCrLf & "B" & vbTab & "/b/" & vbTab & "/b/x/"
        Settings.Regex = True
        Settings.SearchH = True
        Dim objLocation As Point, strItems As String = "", strRoot As String = "", blnRegex, blnH As Boolean, strStatus As String = ""
        RunProgram(Sub(f)
                       objLocation = f.Location
                       ' "A,B/0" means both titles were loaded in saved order and the first one is
                       ' selected.
                       strItems = String.Join(",", f.CBO_SYSTEM_TITLE.Items.Cast(Of String)) & "/" & f.CBO_SYSTEM_TITLE.SelectedIndex
                       strRoot = f.CCN_TXT_PATHNAME.PathName
                       blnRegex = f.CHK_REGEX.Checked
                       blnH = f.CHK_SEARCH_H.Checked
                       strStatus = f.STS_STATUS.Text
                   End Sub)
        Equal(New Point(50, 60), objLocation, "location")
        Equal("A,B/0", strItems, "title list")
        Equal("/a/", strRoot, "root of the first setup")
        Check(blnRegex AndAlso blnH, "saved options ticked")
        ' The ready prompt is followed by the version, the same "Ver" text that RunProgram waits
        ' for.
        Check(strStatus.Contains("「処理開始」をクリックして下さい。 (Ver"), strStatus)
    End Sub

    ''' <summary>
    ''' Selecting index 1 picks B, so its first folder becomes the root and its remaining two become
    ''' the excluded list, in saved order.
    ''' </summary>
    Public Sub ChoosingASetupFillsItsFolders()
        Settings.SystemInfo = "A" & vbTab & "/a/" & vbCrLf & "B" & vbTab & "/b/" & vbTab & "/b/x/" & vbTab & "/b/y/"
        OpenForm()
        Form.CBO_SYSTEM_TITLE.SelectedIndex = 1
        Equal("/b/", Form.CCN_TXT_PATHNAME.PathName, "root")
        Equal("/b/x/,/b/y/", String.Join(",", Form.CCN_DGV_PATHNAME.PathName), "excluded")
    End Sub

    Public Sub RootFolderFromDialogAndDrop()
        ' Names ending in "/" with a Nothing value become folders. The returned root is joined
        ' straight onto names, so it ends with a slash.
        Dim strRoot As String = MakeTree(New Dictionary(Of String, Object) From {{"one/", Nothing}, {"two/", Nothing}})
        OpenForm()
        ' The queued path answers the folder dialog opened by the next click. It lacks a trailing
        ' slash, which the form adds.
        Answers.Enqueue(strRoot & "one")
        Click(Form.BTN_PATHNAME)
        ' Single also proves that exactly one dialog was shown.
        Equal("「ルートフォルダ」を指定して下さい", Messages.Single, "dialog text")
        Equal(strRoot & "one/", Form.CCN_TXT_PATHNAME.PathName, "chosen root")
        ' A dropped folder gets the same trailing slash, and it is checked through Text, so the
        ' displayed text carries it too.
        DropFiles(Form.CCN_TXT_PATHNAME, strRoot & "two")
        Equal(strRoot & "two/", Form.CCN_TXT_PATHNAME.Text, "dropped root")
    End Sub

    Public Sub ExcludedFoldersFromDialogAndDrop()
        Dim strRoot As String = MakeTree(New Dictionary(Of String, Object) From {{"a/", Nothing}, {"b/", Nothing}, {"c/", Nothing}, {"d/", Nothing}})
        OpenForm()
        Answers.Enqueue(strRoot & "a")
        Click(Form.BTN_PATHNAME2)
        Answers.Enqueue(strRoot & "b")
        Click(Form.BTN_PATHNAME2)
        ' "a" is dropped again after being added through the dialog. The expected a,b,c,d shows
        ' that a duplicate adds no row and that existing order is kept.
        DropFiles(Form.CCN_DGV_PATHNAME, strRoot & "c", strRoot & "d", strRoot & "a")
        Equal(String.Join(",", {"a/", "b/", "c/", "d/"}.Select(Function(s) strRoot & s)), String.Join(",", Form.CCN_DGV_PATHNAME.PathName), "excluded")
    End Sub

    Public Sub KeywordsPastedAndDropped()
        ' The file ends in a line feed, yet only p and q become rows, so no empty keyword follows
        ' the last line.
        Dim strRoot As String = MakeTree(New Dictionary(Of String, Object) From {{"k.txt", "p" & vbLf & "q" & vbLf}})
        OpenForm()
        DropFiles(Form.DGV_KEYWORDS, strRoot & "k.txt")
        Equal("p,q,", Keywords(), "dropped")
        ' The blank line between y and z is skipped. After the paste only x, y and z remain, so
        ' pasting replaces the dropped keywords rather than appending.
        Clipboard.SetText("x" & vbCrLf & "y" & vbCrLf & vbCrLf & "z")
        Form.DGV_KEYWORDS.Focus()
        Click(Form.CMS_PASTE)
        Form.BTN_OK.Focus()
        Application.DoEvents()
        Equal("x,y,z,", Keywords(), "pasted, after leaving the grid")
    End Sub

    Public Sub SearchWritesBothSheetsAndHeadsTheList()
        Settings.SystemInfo = "A" & vbTab & "/a/"
        Dim strRoot As String = MakeTree(New Dictionary(Of String, Object) From {
            {"a.cpp", "int CFoo::Run(int n)" & vbLf & "{" & vbLf & "    return foo(n);" & vbLf & "}" & vbLf},
            {"sub/b.cpp", "// bar" & vbLf & "int bar;" & vbLf}})
        OpenForm()
        Dim strOut As String = Search(strRoot, "foo", "bar")
        ' The first sheet starts with its title and a header: subfolder, file name, line, function
        ' name, content.
        Check(strOut.StartsWith("特定キーワード使用一覧" & vbLf & "サブフォルダ名" & vbTab & "ファイル名" & vbTab & "行" & vbTab & "関数名" & vbTab & "内容" & vbLf), strOut)
        ' Files in the root have an empty subfolder cell. The function name keeps its return type
        ' but drops the parameter list, and the content cell ends with a space.
        Check(strOut.Contains(vbLf & vbTab & "a.cpp" & vbTab & "3" & vbTab & "int CFoo::Run" & vbTab & "    return foo(n); " & vbLf), strOut)
        Check(strOut.Contains(vbLf & "sub/" & vbTab & "b.cpp" & vbTab & "2" & vbTab & vbTab & "int bar; " & vbLf), strOut)
        Check(strOut.Contains("モジュール別状況" & vbLf & "フォルダ名" & vbTab & "ファイル名" & vbTab & "発見数" & vbLf), strOut)
        ' The second sheet lists folder, file and hit count, here 1 for each file.
        Check(strOut.Contains(vbLf & vbTab & "a.cpp" & vbTab & "1" & vbLf) AndAlso strOut.Contains(vbLf & "sub/" & vbTab & "b.cpp" & vbTab & "1" & vbLf), strOut)
        ' The title used for the run, T, is placed before the saved title A.
        Equal("T,A", String.Join(",", Form.CBO_SYSTEM_TITLE.Items.Cast(Of String)), "title list")
        ' Search gives an empty string when nothing was printed. The run instead shows the no-hit
        ' message checked next.
        Equal("", Search(strRoot, "nothing"), "printed with no hit")
        Equal("対象となるキーワードは１件もありません。", Messages.Last, "message with no hit")
        Click(Form.BTN_CANCEL)
        Check(Form.IsDisposed, "Esc closes the window after a run with no hit")
    End Sub

    Public Sub ExistingExcelInstance()
        Dim strRoot As String = MakeTree(New Dictionary(Of String, Object) From {{"a.cpp", "foo" & vbLf}})
        OpenForm()
        Search(strRoot, "foo")
        ' The first run leaves an Excel object in Running. With OPT_OLD_INSTANCE checked, the
        ' second run must reuse that object and add a second workbook.
        Dim objExcel As ExcelApplication = ExcelApplication.Running
        Form.OPT_OLD_INSTANCE.Checked = True
        Check(Search(strRoot, "foo").Contains("a.cpp"), "printed by the running Excel")
        Check(objExcel Is ExcelApplication.Running AndAlso objExcel.Workbooks.Items.Count = 2, "second workbook in the same Excel")
        ' With no running Excel, the run prints nothing and warns instead.
        ExcelApplication.Running = Nothing
        Equal("", Search(strRoot, "foo"), "printed with no Excel")
        Check(Messages.Last.StartsWith("起動中のExcelがありません。"), Messages.Last)
        Click(Form.BTN_CANCEL)
        Check(Form.IsDisposed, "Esc closes the window after a run with no Excel")
    End Sub

    Public Sub EscCancelsARunningSearch()
        ' A run that fails first: its error must not come back on the cancel below.
        Dim strBroken As String = MakeTree(New Dictionary(Of String, Object))
        ' A dangling symbolic link named a.cpp makes the file unreadable, so this run fails with a
        ' message that ends with its path.
        Diagnostics.Process.Start("ln", "-s missing " & strBroken & "a.cpp").WaitForExit()
        Equal("", Search(strBroken, "foo"), "printed by a failed run")
        Check(Messages.Last.EndsWith(strBroken & "a.cpp"), Messages.Last)
        Dim tblFile As New Dictionary(Of String, Object)
        For intIDX As Integer = 0 To 29
            tblFile.Add("s" & intIDX & "/a.cpp", "foo" & vbLf & String.Concat(Enumerable.Repeat("int x;" & vbLf, 3000)))
        Next
        Dim strRoot As String = MakeTree(tblFile)
        Dim lstSeen As New List(Of String)
        ' The first Esc is answered No so the run continues, and the second is answered Yes so it
        ' stops.
        Dim tblAnswer() As DialogResult = {DialogResult.No, DialogResult.Yes}
        Dim intSent As Integer = 0
        Dim objPressEsc As Action = Sub()
                                        ' Esc as a real key, answered once the scan has shown three
                                        ' folders, and again three folders after each answer.
                                        Dim strStatus As String = Form.STS_STATUS.Text
                                        ' The tick fires many times per status, so each distinct
                                        ' per-folder status text is counted only once.
                                        If strStatus.EndsWith("処理中．．．．") AndAlso lstSeen.Contains(strStatus) = False Then lstSeen.Add(strStatus)
                                        ' With intSent at 0 the first Esc goes out after 3
                                        ' distinct folders, and with intSent at 1 the second goes
                                        ' out after 6.
                                        If lstSeen.Count = 3 * (intSent + 1) Then
                                            Answers.Enqueue(tblAnswer(intSent))
                                            intSent += 1
                                            If intSent = tblAnswer.Length Then OnTick = Nothing
                                            Threading.Thread.Sleep(SystemInformation.DoubleClickTime + 50)
                                            ' xdotool points the mouse at the window and sends a
                                            ' real Escape key, so the key passes through the
                                            ' form's own key handling rather than a PerformClick.
                                            Diagnostics.Process.Start("xdotool", "mousemove --window " & Form.Handle.ToString & " 20 20 key Escape").WaitForExit()
                                        End If
                                    End Sub
        OnTick = objPressEsc
        ' Cleared so the failed run's message cannot be counted below.
        Messages.Clear()
        ' Rows ending in "a.cpp", a tab and "1" are second-sheet rows, one per file that was
        ' scanned before the Yes.
        Dim intFound As Integer = Search(strRoot, "foo").Split(vbLf).Count(Function(s) s.EndsWith("a.cpp" & vbTab & "1"))
        Equal(3, Messages.Count, "start, and a cancel confirmation for each Esc: " & String.Join(" / ", Messages))
        Check(Messages.Skip(1).All(Function(s) s.StartsWith("「処理中断」がクリックされました。")), Messages.Last)
        ' More than zero shows that hits found before the cancel are still printed, and fewer than
        ' 30 shows that the run stopped early.
        Check(intFound > 0 AndAlso intFound < 30, "files found before Yes: " & intFound)
        Check(Form.Visible, "window still open")
        ' Cancelled before any hit: nothing goes to Excel, and Esc then closes the window.
        lstSeen.Clear()
        ' One Yes after three folders. "bar" matches nothing, so the cancelled run has no hit to
        ' print.
        tblAnswer = {DialogResult.Yes}
        intSent = 0
        OnTick = objPressEsc
        Equal("", Search(strRoot, "bar"), "printed after a cancel with no hit")
        Click(Form.BTN_CANCEL)
        Check(Form.IsDisposed, "Esc closes the window after a cancel with no hit")
    End Sub

    Public Sub ClearKeywords()
        OpenForm()
        SetKeywords("a", "b")
        ' The No answers the clear confirmation, and the keywords must survive it.
        Answers.Enqueue(DialogResult.No)
        Click(Form.MNU_CLEAR_KEYWORD)
        Equal("a,b,", Keywords(), "after No")
        Answers.Enqueue(DialogResult.Yes)
        Click(Form.MNU_CLEAR_KEYWORD)
        Equal("", Keywords(), "after Yes")
    End Sub

    Public Sub ClearExcludedFolders()
        OpenForm()
        ' PathName takes an array, and its length counts the grid's excluded rows.
        Form.CCN_DGV_PATHNAME.PathName = {"/r/a/", "/r/b/"}
        Answers.Enqueue(DialogResult.No)
        Click(Form.MNU_CLEAR_OMITPATH)
        Equal(2, Form.CCN_DGV_PATHNAME.PathName.Length, "after No")
        Answers.Enqueue(DialogResult.Yes)
        Click(Form.MNU_CLEAR_OMITPATH)
        Equal(0, Form.CCN_DGV_PATHNAME.PathName.Length, "after Yes")
    End Sub

    Public Sub DeleteSystemTitle()
        Settings.SystemInfo = "A" & vbTab & "/a/" & vbCrLf & "B" & vbTab & "/b/"
        OpenForm()
        Answers.Enqueue(DialogResult.Yes)
        ' The start-up selection is A, the first setup, so the confirmation names A. After Yes, B
        ' is selected and its root loads.
        Click(Form.MNU_DELETE_TITLE)
        Equal("システムタイトル「A」を削除します。" & vbCrLf & "よろしいですね？", Messages.Single, "confirmation")
        Equal("B", String.Join(",", Form.CBO_SYSTEM_TITLE.Items.Cast(Of String)), "title list")
        Equal("/b/", Form.CCN_TXT_PATHNAME.PathName, "root of the remaining setup")
    End Sub

    Public Sub GuideOpensInTheAssociatedProgram()
        ' A shell script named xdg-open writes its first argument to a file called "opened" beside
        ' itself. Putting its folder first in PATH lets the test see what the menu opens without
        ' starting a viewer.
        Dim strBin As String = MakeTree(New Dictionary(Of String, Object) From {{"xdg-open", "#!/bin/sh" & vbLf & "echo ""$1"" > ""$(dirname ""$0"")/opened""" & vbLf}})
        Diagnostics.Process.Start("chmod", "+x " & strBin & "xdg-open").WaitForExit()
        Dim strPath As String = Environment.GetEnvironmentVariable("PATH")
        Dim strGuide As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "C++キーワード使用一覧.txt")
        Environment.SetEnvironmentVariable("PATH", strBin & ":" & strPath)
        Try
            OpenForm()
            Click(Form.MNU_GUIDE)
            ' The script runs as a separate process, so the test polls for its output for up to 50
            ' × 100 ms, that is 5 seconds.
            For intWait As Integer = 1 To 50
                If File.Exists(strBin & "opened") Then Exit For
                Threading.Thread.Sleep(100)
            Next
            Equal(strGuide, File.ReadAllText(strBin & "opened").Trim, "file handed to xdg-open")
            ' Moving the guide away makes the second click take the missing-file path.
            File.Move(strGuide, strGuide & ".bak")
            Click(Form.MNU_GUIDE)
            ' A count of exactly 1 also shows that the first, successful open produced no message.
            Check(Messages.Count = 1 AndAlso Messages(0).Length <> 0, "message for a missing guide")
        Finally
            ' Finally restores PATH and the guide file even when a check above throws, so later
            ' tests see them unchanged.
            Environment.SetEnvironmentVariable("PATH", strPath)
            If File.Exists(strGuide & ".bak") Then File.Move(strGuide & ".bak", strGuide)
        End Try
    End Sub

    Public Sub CloseSavesAndTheNextStartRestores()
        Dim strRoot As String = MakeTree(New Dictionary(Of String, Object) From {{"a.cpp", "foo" & vbLf}, {"x/", Nothing}})
        RunProgram(Sub(f)
                       ' These changes are made inside the live program, so they reach the
                       ' settings only through its close.
                       f.CCN_DGV_PATHNAME.PathName = {strRoot & "x/"}
                       f.CHK_CASE.Checked = False
                       f.CHK_PREV_NEXT.Checked = True
                       Search(strRoot, "foo")
                       f.Location = New Point(30, 40)
                   End Sub)
        ' Reload reads the stored settings again, so the checks see what the close actually saved.
        Settings.Reload()
        ' Only setup T is saved: its root, then its excluded folder, on one line.
        Equal("T" & vbTab & strRoot & vbTab & strRoot & "x/", Settings.SystemInfo, "saved setups")
        Equal(New Point(30, 40), Settings.FormLocation, "saved location")
        Dim strState As String = ""
        ' A second start must bring back the title, both folder lists, both options and the moved
        ' location.
        RunProgram(Sub(f) strState = f.CBO_SYSTEM_TITLE.Text & "," & f.CCN_TXT_PATHNAME.PathName & "," & f.CCN_DGV_PATHNAME.PathName(0) & "," & f.CHK_CASE.Checked & "," & f.CHK_PREV_NEXT.Checked & "," & f.Location.ToString)
        Equal("T," & strRoot & "," & strRoot & "x/,False,True,{X=30,Y=40}", strState, "restored")
    End Sub

    Private Function Keywords() As String
        ' The first cell of each row is read, skipping the grid's empty new-row line, and each
        ' value is followed by a comma. An empty grid therefore gives "".
        Return String.Concat(Form.DGV_KEYWORDS.Rows.Cast(Of DataGridViewRow).Where(Function(r) Not r.IsNewRow).Select(Function(r) CStr(r.Cells(0).Value) & ","))
    End Function

End Module
