Imports System.Reflection
Imports System.ComponentModel
Imports CPPSearchKeywords

''' <summary>
''' Drives the program's form from the test's side: it answers the program's message boxes and
''' folder dialogs from a queue, keeps each message, and reads what the Excel stand-in printed.
''' </summary>
Friend Module Driver
    Private Const cnsFlags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.IgnoreCase
    ''' <summary>
    ''' A DialogResult answers the next message box, a String the next folder dialog.
    ''' </summary>
    Public ReadOnly Answers As New Queue(Of Object)
    Public ReadOnly Messages As New List(Of String)
    ''' <summary>
    ''' Run on every tick, for a test that acts while the program is busy.
    ''' </summary>
    Public OnTick As Action
    Public Form As frmCPPSearchKeywords
    Private WithEvents m_objTimer As New Timer With {.Interval = 10}
    Private m_lstTemp As New List(Of String)

    Public ReadOnly Property Settings As CPPSearchKeywords.My.MySettings
        Get
            Return CPPSearchKeywords.My.MySettings.Default
        End Get
    End Property

    Public Sub Reset()
        Answers.Clear()
        Messages.Clear()
        OnTick = Nothing
        Settings.Reset()
        Settings.UpdateRequired = False
        m_objTimer.Start()
    End Sub

    Public Sub CloseAll()
        For Each objForm As Form In Application.OpenForms.Cast(Of Form)().ToArray()
            objForm.Dispose()
        Next
        For Each strPath As String In m_lstTemp
            Directory.Delete(strPath, True)
        Next
        m_lstTemp.Clear()
    End Sub

    Private Sub m_objTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles m_objTimer.Tick
        If OnTick IsNot Nothing Then OnTick()
        For Each objForm As Form In Application.OpenForms.Cast(Of Form)().ToArray()
            If objForm.Visible = False Then Continue For
            Select Case objForm.GetType.Name
                Case "MessageBoxForm"
                    Messages.Add(CStr(objForm.GetType.GetField("msgbox_text", cnsFlags).GetValue(objForm)))
                    Dim enmAnswer As DialogResult = If(Answers.Count <> 0, CType(Answers.Dequeue, DialogResult), DialogResult.OK)
                    objForm.GetType.GetMethod(enmAnswer.ToString & "Click", cnsFlags).Invoke(objForm, {objForm, EventArgs.Empty})
                Case "DialogForm"
                    Dim objDialog As Object = objForm.GetType.GetField("owner", cnsFlags).GetValue(objForm)
                    Messages.Add(CType(objDialog, FolderBrowserDialog).Description)
                    CType(objDialog, FolderBrowserDialog).SelectedPath = CStr(Answers.Dequeue)
                    CType(objDialog.GetType.GetField("okButton", cnsFlags).GetValue(objDialog), Button).PerformClick()
            End Select
        Next
    End Sub

    Public Function OpenForm() As frmCPPSearchKeywords
        Form = New frmCPPSearchKeywords
        Form.Show()
        Application.DoEvents()
        Return Form
    End Function

    ''' <summary>
    ''' Clicks once the double-click time since the last click has passed.
    ''' </summary>
    Public Sub Click(ByVal objItem As Component)
        Threading.Thread.Sleep(SystemInformation.DoubleClickTime + 50)
        If TypeOf objItem Is Button Then
            CType(objItem, Button).PerformClick()
        Else
            CType(objItem, ToolStripItem).PerformClick()
        End If
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Raises a drop of files on a control, as a file manager does.
    ''' </summary>
    Public Sub DropFiles(ByVal objControl As Control, ByVal ParamArray tblPath() As String)
        Dim objData As New DataObject(DataFormats.FileDrop, tblPath)
        Dim e As New DragEventArgs(objData, 0, 0, 0, DragDropEffects.Copy, DragDropEffects.None)
        GetType(Control).GetMethod("OnDragEnter", cnsFlags).Invoke(objControl, {e})
        If e.Effect <> DragDropEffects.None Then
            GetType(Control).GetMethod("OnDragDrop", cnsFlags).Invoke(objControl, {e})
        End If
    End Sub

    ''' <summary>
    ''' A new folder tree; each key is a path below the root, ending in "/" for a folder.
    ''' </summary>
    Public Function MakeTree(ByVal tblFile As Dictionary(Of String, Object)) As String
        Dim strRoot As String = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString("N")) & Path.DirectorySeparatorChar
        m_lstTemp.Add(strRoot)
        Directory.CreateDirectory(strRoot)
        For Each objItem In tblFile
            Dim strPath As String = strRoot & objItem.Key
            Directory.CreateDirectory(Path.GetDirectoryName(strPath))
            If TypeOf objItem.Value Is Byte() Then
                File.WriteAllBytes(strPath, CType(objItem.Value, Byte()))
            ElseIf objItem.Value IsNot Nothing Then
                File.WriteAllText(strPath, CStr(objItem.Value))
            End If
        Next
        Return strRoot
    End Function

    ''' <summary>
    ''' Types each keyword into the grid's new row, as a user does.
    ''' </summary>
    Public Sub SetKeywords(ByVal ParamArray tblKeyword() As String)
        With Form.DGV_KEYWORDS
            .Rows.Clear()
            For Each strKeyword As String In tblKeyword
                .CurrentCell = .Rows(.Rows.Count - 1).Cells(0)
                .BeginEdit(False)
                .EditingControl.Text = strKeyword
                .NotifyCurrentCellDirty(True)
                .EndEdit()
            Next
        End With
    End Sub

    ''' <summary>
    ''' Clicks 処理開始 with the title "T", the root and the keywords, answers the confirmation,
    ''' and returns what Excel printed.
    ''' </summary>
    Public Function Search(ByVal strRoot As String, ByVal ParamArray tblKeyword() As String) As String
        If Form Is Nothing OrElse Form.IsDisposed Then OpenForm()
        Form.CBO_SYSTEM_TITLE.Text = "T"
        Form.CCN_TXT_PATHNAME.PathName = strRoot
        SetKeywords(tblKeyword)
        Answers.Enqueue(DialogResult.Yes)
        Dim objOut As TextWriter = Console.Out
        Dim objPrinted As New StringWriter
        Console.SetOut(objPrinted)
        Try
            Click(Form.BTN_OK)
        Finally
            Console.SetOut(objOut)
        End Try
        Return objPrinted.ToString.Replace(vbCrLf, vbLf)
    End Function

    ''' <summary>
    ''' The data rows that Excel printed for sheet 1 or 2, sorted, without the heading row.
    ''' </summary>
    Public Function SheetRows(ByVal strOut As String, ByVal intSheet As Integer) As String
        Dim tblPart() As String = strOut.Split({"モジュール別状況" & vbLf}, StringSplitOptions.None)
        Dim tblRow = tblPart(intSheet - 1).Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Skip(3 - intSheet)
        Return String.Join("|", tblRow.OrderBy(Function(r) r, StringComparer.Ordinal))
    End Function

    ''' <summary>
    ''' The given columns of each sorted data row, joined, the rows separated by commas.
    ''' </summary>
    Public Function SheetColumns(ByVal strOut As String, ByVal intSheet As Integer, ByVal ParamArray tblCol() As Integer) As String
        Dim tblRow() As String = SheetRows(strOut, intSheet).Split({"|"c}, StringSplitOptions.RemoveEmptyEntries)
        Return String.Join(",", tblRow.Select(Function(r) String.Concat(tblCol.Select(Function(c) r.Split(vbTab)(c)))))
    End Function

    Public Sub Check(ByVal blnOK As Boolean, ByVal strWhat As String)
        If blnOK = False Then Throw New Exception(strWhat)
    End Sub

    Public Sub Equal(ByVal objExpected As Object, ByVal objActual As Object, ByVal strWhat As String)
        If Not Object.Equals(objExpected, objActual) Then
            Throw New Exception(strWhat & ": expected <" & CStr(objExpected) & ">, got <" & CStr(objActual) & ">")
        End If
    End Sub
End Module
