Imports System.Drawing
Imports System.IO
Imports System.Reflection
Imports GyroRemote_Server_WPF
Imports Xunit

Public Class ServerTests

    <Fact>
    Public Sub WindowListIconIsAnImage()
        ' The test assembly's own file is used because it is sure to exist on disk.
        Dim converter As New FileToImageIconConverter(GetType(ServerTests).Assembly.Location)

        ' The bytes are decoded back into an image, which proves the PNG bytes are valid.
        Using image As Image = Image.FromStream(New MemoryStream(converter.IconAsByte))
            Assert.True(image.Width > 0)
        End Using
    End Sub

    <Fact>
    Public Sub AudioLibraryForTheStartLoads()
        ' The embedded bytes are loaded straight into memory as an assembly, without first being
        ' written to disk.
        Dim library As Assembly = Assembly.Load(GyroRemote_Server_WPF.My.Resources.CoreAudioApi)

        Assert.NotNull(library.GetType("CoreAudioApi.MMDeviceEnumerator"))
    End Sub

End Class
