Namespace My

    Partial Friend Class MyApplication

        ''' <summary>
        ''' The form that the program works on; Form_Load sets it.
        ''' </summary>
        Public Property TargetForm As Form

    End Class

End Namespace
