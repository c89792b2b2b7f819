''' <summary>
''' What TXT_PATHNAME and DGV_PATHNAME share.
''' </summary>
Friend Module modPathName

    ''' <summary>
    ''' The folder with a trailing separator; "" stays "".
    ''' </summary>
    Friend Function FP_GetFolderPath(ByVal strPath As String) As String
        strPath = String.Empty & strPath
        If strPath.Length <> 0 AndAlso strPath.EndsWith(IO.Path.DirectorySeparatorChar) = False Then
            strPath &= IO.Path.DirectorySeparatorChar
        End If
        Return strPath
    End Function

    ''' <summary>
    ''' Lets files dropped from a file manager in.
    ''' </summary>
    Friend Sub GP_AcceptFileDrop(ByVal e As DragEventArgs)
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.Copy
        End If
    End Sub

    ''' <summary>
    ''' The folders among the dropped files.
    ''' </summary>
    Friend Function FP_GetDroppedFolders(ByVal e As DragEventArgs) As String()
        If e.Data.GetDataPresent(DataFormats.FileDrop) = False Then
            Return New String() {}
        End If
        Return Array.FindAll(CType(e.Data.GetData(DataFormats.FileDrop), String()), AddressOf IO.Directory.Exists)
    End Function

    ''' <summary>
    ''' Brings the named window forward; a failure is ignored.
    ''' </summary>
    Friend Sub GP_ActivateWindow(ByVal strWindowName As String)
        Try
            AppActivate(strWindowName)
        Catch ex As Exception
        End Try
    End Sub

End Module
