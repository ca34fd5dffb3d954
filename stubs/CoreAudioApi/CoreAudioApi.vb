' Replacement for the CoreAudioApi library: the default audio device, its volume and its peak
' meter, handed on to NAudio.Wasapi, whose CoreAudioApi types do the work on Windows.
Imports NAudio.CoreAudioApi

Public Enum EDataFlow
    eRender = DataFlow.Render
End Enum

Public Enum ERole
    eMultimedia = Role.Multimedia
End Enum

Public Class MMDeviceEnumerator
    Public Function GetDefaultAudioEndpoint(dataFlow As EDataFlow, role As ERole) As MMDevice
        Return New MMDevice(New NAudio.CoreAudioApi.MMDeviceEnumerator().GetDefaultAudioEndpoint(dataFlow, role))
    End Function
End Class

Public Class MMDevice
    Private ReadOnly device As NAudio.CoreAudioApi.MMDevice

    Friend Sub New(device As NAudio.CoreAudioApi.MMDevice)
        Me.device = device
    End Sub

    ''' <summary>MasterVolumeLevelScalar (0 to 1, read and set) and Mute.</summary>
    Public ReadOnly Property AudioEndpointVolume As AudioEndpointVolume
        Get
            Return device.AudioEndpointVolume
        End Get
    End Property

    ''' <summary>MasterPeakValue, 0 to 1.</summary>
    Public ReadOnly Property AudioMeterInformation As AudioMeterInformation
        Get
            Return device.AudioMeterInformation
        End Get
    End Property
End Class
