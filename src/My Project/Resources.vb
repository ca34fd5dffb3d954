Imports System.IO

Namespace My.Resources

    ''' <summary>
    ''' The files embedded in the program under their own names: the audio library written beside
    ''' the executable, and the cursors shown while the phone moves the pointer.
    ''' </summary>
    Friend Module Resources

        Private Function read(name As String) As Byte()
            Using stream As Stream = GetType(Resources).Assembly.GetManifestResourceStream(name), buffer As New MemoryStream
                stream.CopyTo(buffer)
                Return buffer.ToArray()
            End Using
        End Function

        Friend ReadOnly Property CoreAudioApi As Byte()
            Get
                Return read("CoreAudioApi.dll")
            End Get
        End Property

        Friend ReadOnly Property arrow As Byte()
            Get
                Return read("arrow.cur")
            End Get
        End Property

        Friend ReadOnly Property working As Byte()
            Get
                Return read("working.ani")
            End Get
        End Property

        Friend ReadOnly Property busy As Byte()
            Get
                Return read("busy.ani")
            End Get
        End Property

    End Module

End Namespace
