' Starts the WPF program by first making sure CoreAudioApi.dll sits beside the executable, writing
' it from embedded resources if it is absent, then showing the main window. Any unhandled
' dispatcher exception offers to save the shared errorLog text and then ends the process.
Option Explicit On

Imports Microsoft.Win32
Imports System.IO
Imports System.Windows

Class Application
    Inherits System.Windows.Application

    ''' <summary>
    ''' Shared text written out by onException; nothing in this class fills it.
    ''' </summary>
    Public Shared errorLog As String

    Public Sub Activate()
        If Me.MainWindow.WindowState = WindowState.Minimized Then
            Me.MainWindow.WindowState = WindowState.Normal
        End If
        Me.MainWindow.Activate()
    End Sub

    Protected Overrides Sub OnStartup(e As System.Windows.StartupEventArgs)
        MyBase.OnStartup(e)
        ' Runs before the window is created, so the library is in place first.
        DoAdminTask()
        Dim mainWindow As New MainWindow()
        mainWindow.Show()
    End Sub
    Private Sub DoAdminTask()
        Try
            If Not File.Exists(My.Application.Info.DirectoryPath + "\CoreAudioApi.dll") Then
                File.WriteAllBytes(My.Application.Info.DirectoryPath + "\CoreAudioApi.dll", My.Resources.CoreAudioApi)
            End If
        Catch unauthex As UnauthorizedAccessException
            ' When writing is denied, UAC.RestartElevated is called, and OnStartup still goes on
            ' to show the window.
            UAC.RestartElevated()
        Catch ex As Exception
            ' A partly written library is removed so that the next start extracts it again; the
            ' program can't run without it.
            File.Delete(My.Application.Info.DirectoryPath + "\CoreAudioApi.dll")
            MessageBox.Show(ex.Message, ex.ToString())
            End
        End Try
    End Sub
    Private Sub onException() Handles Me.DispatcherUnhandledException
        Dim task As MessageBoxResult = MessageBox.Show("An unknown exception occured. Would you like to save the log file?", "Error", MessageBoxButton.OKCancel)
        If task = MessageBoxResult.OK Then
            Dim fileDialog As New Microsoft.Win32.SaveFileDialog()
            fileDialog.DefaultExt = ".txt"
            fileDialog.FileName = "gyroremote_log"
            fileDialog.Filter = "Text documents (.txt)|*.txt"

            Dim result As Boolean? = fileDialog.ShowDialog()

            ' A cancelled or closed dialog gives False or Nothing, which skips writing.
            If result = True Then
                File.WriteAllText(fileDialog.FileName, errorLog)
            End If
        End If
        End
    End Sub
End Class
