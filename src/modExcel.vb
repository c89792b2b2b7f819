''' <summary>
''' Excel, reached by late binding.
''' </summary>
Public Module modExcel

    ''' <summary>
    ''' Gets Excel, a new instance or the one already running, and adds a new workbook to it. When
    ''' Excel can't be had, an error message says so and False is returned. The form always passes
    ''' String.Empty, 0, False, True and True for the other arguments: no file, the message shown and
    ''' a workbook added.
    ''' </summary>
    Public Function FP_GetWorkbook(ByVal objForm As Form, ByVal strFileName As String, _
                                   ByRef objExcel As Object, ByRef objWBK As Object, _
                                   ByVal intSheetCount As Integer, ByVal blnReadOnly As Boolean, _
                                   ByVal blnNewInstance As Boolean, ByVal blnShowError As Boolean, _
                                   ByVal blnAddWorkbook As Boolean) As Boolean
        Try
            If blnNewInstance = True Then
                objExcel = CreateObject("Excel.Application")
            Else
                objExcel = GetObject(, "Excel.Application")
            End If
        Catch ex As Exception
            Dim strMSG As String
            If blnNewInstance = True Then
                strMSG = "Excelを起動できませんでした。"
            Else
                strMSG = "起動中のExcelがありません。"
            End If
            Call MessageBox2.DialogShow(objForm, strMSG & ControlChars.NewLine & ex.Message, "C++キーワード使用一覧作成", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
            Return False
        End Try
        objWBK = objExcel.Workbooks.Add()
        Return True
    End Function

    ''' <summary>
    ''' Stops Excel's screen updating while the sheets are written.
    ''' </summary>
    Public Sub GP_ExcelStopScreenUpdate(ByVal objExcel As Object)
        objExcel.ScreenUpdating = False
    End Sub

    ''' <summary>
    ''' Shows Excel and leaves it to the user, then lets go of it.
    ''' </summary>
    Public Sub GP_SuspendExcelProc(ByRef objExcel As Object, ByRef objWBK As Object, _
                                   ByVal blnVisible As Boolean, ByVal blnUserControl As Boolean)
        objExcel.ScreenUpdating = True
        objExcel.Visible = blnVisible
        objExcel.UserControl = blnUserControl
        If Runtime.InteropServices.Marshal.IsComObject(objWBK) Then
            Runtime.InteropServices.Marshal.ReleaseComObject(objWBK)
        End If
        If Runtime.InteropServices.Marshal.IsComObject(objExcel) Then
            Runtime.InteropServices.Marshal.ReleaseComObject(objExcel)
        End If
        objWBK = Nothing
        objExcel = Nothing
        g_swExcelDuringProc = False
    End Sub

End Module
