''' <summary>
''' Tells whether a network connection is available before the update check goes online.
''' </summary>
Public Class InternetChecker
    Public Shared Function IsConnectedToInternet() As Boolean
        Return My.Computer.Network.IsAvailable
    End Function
End Class
