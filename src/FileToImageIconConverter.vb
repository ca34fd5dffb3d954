Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO

''' <summary>
''' The icon that Windows associates with a file, as PNG bytes for the phone's window list.
''' </summary>
Public Class FileToImageIconConverter
    Public ReadOnly Property IconAsByte As Byte()

    Public Sub New(filePath As String)
        Using icon As Icon = Icon.ExtractAssociatedIcon(filePath), bitmap As Bitmap = icon.ToBitmap(), stream As New MemoryStream
            bitmap.Save(stream, ImageFormat.Png)
            IconAsByte = stream.ToArray()
        End Using
    End Sub
End Class
