''' <summary>
''' The program's message box: modal over its owner.
''' </summary>
Public Class MessageBox2

    ''' <summary>
    ''' Hands every argument unchanged to MessageBox.Show, so the box is modal to objOwner and
    ''' returns whichever button the user pressed.
    ''' </summary>
    Public Shared Function DialogShow(ByVal objOwner As IWin32Window, ByVal strText As String, ByVal strCaption As String, _
                                      ByVal enmButtons As MessageBoxButtons, ByVal enmIcon As MessageBoxIcon, _
                                      ByVal enmDefaultButton As MessageBoxDefaultButton) As DialogResult
        Return MessageBox.Show(objOwner, strText, strCaption, enmButtons, enmIcon, enmDefaultButton)
    End Function

End Class
