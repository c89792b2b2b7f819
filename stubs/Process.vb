' STAND-IN: Mono's Process.Start does not open a document with its associated program. This
' Process, compiled in only where the OS is not Windows, hands an existing file to xdg-open, the
' desktop's way to open it; a missing file, or no xdg-open, fails as the runtime does.
Friend Class Process

    Public Shared Function Start(ByVal fileName As String) As System.Diagnostics.Process
        If IO.File.Exists(fileName) = False Then
            Return System.Diagnostics.Process.Start(fileName)
        End If
        Return System.Diagnostics.Process.Start("xdg-open", """" & fileName & """")
    End Function

End Class
