' Replacement for the SendInput library: mouse wheel notches sent through user32's SendInput.
Imports System.Runtime.InteropServices

Public Class Mouse
    Private Const INPUT_MOUSE As Integer = 0
    Private Const MOUSEEVENTF_WHEEL As Integer = &H800
    Private Const WHEEL_DELTA As Integer = 120

    <StructLayout(LayoutKind.Sequential)>
    Private Structure MOUSEINPUT
        Public dx As Integer
        Public dy As Integer
        Public mouseData As Integer
        Public dwFlags As Integer
        Public time As Integer
        Public dwExtraInfo As IntPtr
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Private Structure INPUT
        Public type As Integer
        Public mi As MOUSEINPUT
    End Structure

    Private Declare Function SendInput Lib "user32.dll" (ByVal nInputs As Integer, ByVal pInputs As INPUT(), ByVal cbSize As Integer) As Integer

    ''' <summary>Turns the wheel by the given notches: positive away from the user, negative toward.</summary>
    Public Shared Sub WheelRoll(notches As Integer)
        Dim inputs As INPUT() = {New INPUT With {.type = INPUT_MOUSE, .mi = New MOUSEINPUT With {.mouseData = notches * WHEEL_DELTA, .dwFlags = MOUSEEVENTF_WHEEL}}}
        SendInput(inputs.Length, inputs, Marshal.SizeOf(GetType(INPUT)))
    End Sub
End Class
