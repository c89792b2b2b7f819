''' <summary>
''' Globals and helpers shared by the form.
''' </summary>
Public Module modCommon
    Public g_objOwnerForm As Form                       'オーナーフォーム
    Public g_swExcelDuringProc As Boolean = False       'Excel処理実行中か否か
    Public g_swPrintCancel As Boolean = False           'キャンセルボタンクリックフラグ
    Public g_strFatalErrMSG As String = String.Empty    '処理中の致命的エラーメッセージ

    ''' <summary>
    ''' Appends a message, on a new line when strErrMSG already holds one.
    ''' </summary>
    Public Sub GP_AppendMessage(ByRef strErrMSG As String, ByVal strMSG As String)
        If strErrMSG.Length <> 0 Then
            strErrMSG &= ControlChars.NewLine
        End If
        strErrMSG &= strMSG
    End Sub

    ''' <summary>
    ''' The encoding of a source file: a BOM's encoding, else UTF-8 when the bytes are valid UTF-8,
    ''' else Shift_JIS (code page 932).
    ''' </summary>
    Public Function FP_GetCode(ByVal btArr As Byte()) As System.Text.Encoding
        If btArr.Length >= 3 AndAlso btArr(0) = &HEF AndAlso btArr(1) = &HBB AndAlso btArr(2) = &HBF Then
            Return System.Text.Encoding.UTF8
        End If
        If btArr.Length >= 2 AndAlso btArr(0) = &HFF AndAlso btArr(1) = &HFE Then
            Return System.Text.Encoding.Unicode
        End If
        If btArr.Length >= 2 AndAlso btArr(0) = &HFE AndAlso btArr(1) = &HFF Then
            Return System.Text.Encoding.BigEndianUnicode
        End If
        Try
            Call New System.Text.UTF8Encoding(False, True).GetCharCount(btArr)
            Return System.Text.Encoding.UTF8
        Catch ex As System.Text.DecoderFallbackException
            Return System.Text.Encoding.GetEncoding(932)
        End Try
    End Function

    ''' <summary>
    ''' Scales the form by the screen's DPI over 96; no change at 96.
    ''' </summary>
    Public Sub GP_AdjustFormSizeByDpi(ByVal objForm As Form)
        Using g As Graphics = objForm.CreateGraphics()
            If g.DpiX <> 96.0F OrElse g.DpiY <> 96.0F Then
                objForm.Scale(New SizeF(g.DpiX / 96.0F, g.DpiY / 96.0F))
            End If
        End Using
    End Sub

    ''' <summary>
    ''' How many characters of the text box's font fit across its width.
    ''' </summary>
    Public Function FP_GetLengthShowable(ByVal objTextBox As TextBox) As Integer
        Dim intCharWidth As Integer = TextRenderer.MeasureText("0", objTextBox.Font, Size.Empty, TextFormatFlags.NoPadding).Width
        Return objTextBox.Width \ Math.Max(intCharWidth, 1)
    End Function

    ''' <summary>
    ''' Puts the form at the saved location when that lies on a screen, else centres it on the
    ''' primary screen.
    ''' </summary>
    Public Sub GP_FormAdjustLocation1(ByVal objForm As Form, ByVal ptLocation As Point, _
                                      ByVal blnCenterOwner As Boolean, ByVal objOwner As Form)
        For Each objScreen As Screen In Screen.AllScreens
            If objScreen.WorkingArea.Contains(ptLocation) Then
                objForm.Location = ptLocation
                Exit Sub
            End If
        Next
        Dim rcArea As Rectangle = Screen.PrimaryScreen.WorkingArea
        objForm.Location = New Point(rcArea.Left + (rcArea.Width - objForm.Width) \ 2, _
                                     rcArea.Top + (rcArea.Height - objForm.Height) \ 2)
    End Sub

End Module
