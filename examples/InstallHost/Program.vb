' Stands in for the installer host (a setup's custom action, or InstallUtil): it builds the
' context from the command line, calls Install and Commit, or Rollback when Install fails.
Module Program
    Function Main(ByVal args() As String) As Integer
        Dim installer As New Installation.PitSInstaller()
        Dim state As New Hashtable()
        installer.Context = New InstallContext(Nothing, args)
        Try
            installer.Install(state)
        Catch ex As Exception
            installer.Rollback(state)
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
        installer.Commit(state)
        Return 0
    End Function
End Module
