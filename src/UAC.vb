''' <summary>
''' Starts the program again with administrator rights and ends this instance.
''' </summary>
Public Class UAC
    Public Shared Sub RestartElevated()
        Dim info As New ProcessStartInfo(Process.GetCurrentProcess().MainModule.FileName)
        info.UseShellExecute = True
        info.Verb = "runas"
        Process.Start(info)
        End
    End Sub
End Class
