' STAND-IN: Visual Basic's GetObject fails under Mono ("Cannot create ActiveX component."). This
' GetObject, compiled in only where the OS is not Windows, hands back the Excel stand-in running
' in this program, else fails the same way.
Public Module GetObjectStub

    Public Function GetObject(Optional ByVal PathName As String = Nothing, Optional ByVal [Class] As String = Nothing) As Object
        If [Class] = "Excel.Application" AndAlso ExcelApplication.Running IsNot Nothing Then
            Return ExcelApplication.Running
        End If
        Throw New Exception("Cannot create ActiveX component.")
    End Function

End Module
