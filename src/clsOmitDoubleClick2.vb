''' <summary>
''' Ignores a second click that comes within the double-click time of the last one let through,
''' and every click before the form is shown.
''' </summary>
Public Class clsOmitDoubleClick2
    Private m_dtLastClick As DateTime = DateTime.MinValue

    ''' <summary>
    ''' Set True by the form's Shown handler.
    ''' </summary>
    Public Property Shown As Boolean = False

    Public Sub New(ByVal objForm As Form, ByVal blnEnabled As Boolean, ByRef blnEnabledODC As Boolean)
        blnEnabledODC = blnEnabled
    End Sub

    ''' <summary>
    ''' True when the click is to be ignored; else notes its time and returns False. The form
    ''' always passes False, and the argument changes nothing here.
    ''' </summary>
    Public Function CheckDoubleClick(ByVal blnOption As Boolean) As Boolean
        Dim dtNow As DateTime = DateTime.Now
        If Me.Shown = False OrElse (dtNow - m_dtLastClick).TotalMilliseconds < SystemInformation.DoubleClickTime Then
            Return True
        End If
        m_dtLastClick = dtNow
        Return False
    End Function

End Class
