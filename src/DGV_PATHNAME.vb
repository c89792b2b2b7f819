''' <summary>
''' A list of folders, each with a trailing separator, in the grid's one column. Folders are added
''' from a folder dialog, one per use, or by dropping one or several on it.
''' </summary>
Public Class DGV_PATHNAME
    Inherits DataGridView

    Public Property Title As String = String.Empty
    Public Property DescriptionText As String = String.Empty
    ''' <summary>
    ''' The window brought forward after a drop.
    ''' </summary>
    Public Property WindowName As String = String.Empty

    ''' <summary>
    ''' The listed folders. Setting it replaces the rows; empty strings are skipped.
    ''' </summary>
    Public Property PathName As String()
        Get
            Dim tblPath(Me.Rows.Count - 1) As String
            For intIDX As Integer = 0 To Me.Rows.Count - 1
                tblPath(intIDX) = CStr(Me.Rows(intIDX).Cells(0).Value)
            Next
            Return tblPath
        End Get
        Set(ByVal value As String())
            ClearList()
            For Each strPath As String In value
                GP_AddPath(strPath)
            Next
        End Set
    End Property

    Public Sub ClearList()
        Me.Rows.Clear()
    End Sub

    Public Sub ShowFolderBrowserDialog()
        Using dlg As New FolderBrowserDialog
            dlg.Description = DescriptionText
            If dlg.ShowDialog(Me.FindForm) = DialogResult.OK Then
                GP_AddPath(dlg.SelectedPath)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Adds a folder that is not empty and not listed yet.
    ''' </summary>
    Private Sub GP_AddPath(ByVal strPath As String)
        strPath = FP_GetFolderPath(strPath)
        If strPath.Length <> 0 AndAlso Array.IndexOf(Me.PathName, strPath) < 0 Then
            Me.Rows.Add(strPath)
        End If
    End Sub

    Private Sub DGV_PATHNAME_DragEnter(ByVal sender As Object, ByVal e As DragEventArgs) Handles Me.DragEnter
        GP_AcceptFileDrop(e)
    End Sub

    Private Sub DGV_PATHNAME_DragDrop(ByVal sender As Object, ByVal e As DragEventArgs) Handles Me.DragDrop
        For Each strPath As String In FP_GetDroppedFolders(e)
            GP_AddPath(strPath)
        Next
        GP_ActivateWindow(WindowName)
    End Sub

End Class
