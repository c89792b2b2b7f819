''' <summary>
''' A read-only text box holding one folder, with a trailing separator. It is filled from a folder
''' dialog or by dropping a folder on it.
''' </summary>
Public Class TXT_PATHNAME
    Inherits TextBox

    Public Property Title As String = String.Empty
    Public Property DescriptionText As String = String.Empty
    ''' <summary>
    ''' The window brought forward after a drop.
    ''' </summary>
    Public Property WindowName As String = String.Empty

    Private m_strPathName As String = String.Empty

    Public Property PathName As String
        Get
            Return m_strPathName
        End Get
        Set(ByVal value As String)
            m_strPathName = FP_GetFolderPath(value)
            Me.Text = m_strPathName
        End Set
    End Property

    ''' <summary>
    ''' Empty when PathName is an existing folder, else the message that says what is wrong.
    ''' </summary>
    Public ReadOnly Property ErrMSG As String
        Get
            If m_strPathName.Length = 0 Then
                Return "「" & Title & "」が指定されていません。"
            ElseIf IO.Directory.Exists(m_strPathName) = False Then
                Return "「" & Title & "」が存在しません。"
            End If
            Return String.Empty
        End Get
    End Property

    Public Sub ShowFolderBrowserDialog()
        Using dlg As New FolderBrowserDialog
            dlg.Description = DescriptionText
            dlg.SelectedPath = m_strPathName
            If dlg.ShowDialog(Me.FindForm) = DialogResult.OK Then
                Me.PathName = dlg.SelectedPath
            End If
        End Using
    End Sub

    ''' <summary>
    ''' The path cut to at most intLength characters, keeping its end.
    ''' </summary>
    Public Function GetDispPathName(ByVal strPathName As String, ByVal intLength As Integer) As String
        If strPathName.Length <= intLength Then
            Return strPathName
        End If
        Return "..." & strPathName.Substring(strPathName.Length - Math.Max(intLength - 3, 0))
    End Function

    Private Sub TXT_PATHNAME_DragEnter(ByVal sender As Object, ByVal e As DragEventArgs) Handles Me.DragEnter
        GP_AcceptFileDrop(e)
    End Sub

    Private Sub TXT_PATHNAME_DragDrop(ByVal sender As Object, ByVal e As DragEventArgs) Handles Me.DragDrop
        For Each strPath As String In FP_GetDroppedFolders(e)
            Me.PathName = strPath
            Exit For
        Next
        GP_ActivateWindow(WindowName)
    End Sub

End Class
