' Stand-in for the Windows shell's SHDocVw library, which is not rebuilt here: only the two types
' and the members that the server's window list uses.

''' <summary>The open shell windows, each an InternetExplorer.</summary>
Public Interface ShellWindows
    Inherits IEnumerable
End Interface

Public Interface InternetExplorer
    ReadOnly Property Document As Object
    ReadOnly Property LocationName As String
End Interface
