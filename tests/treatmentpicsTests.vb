' The class keeps its properties in Shared fields, so these tests stay in one class, which xunit
' runs one test at a time.
Public Class treatmentpicsTests
    Implements IDisposable

    ''' <summary>
    ''' xunit builds a new instance for each test, so every test gets its own random folder and a
    ''' fresh src.png.
    ''' </summary>
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly pics As New treatmentpics

    ' Each test starts from dir/src.png: 800×600, white, with 100-pixel blue strips left and right.
    Public Sub New()
        Directory.CreateDirectory(dir)
        Using bmp As New Bitmap(800, 600), g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.Blue)
            g.FillRectangle(Brushes.White, 100, 0, 600, 600)
            bmp.Save(Path.Combine(dir, "src.png"), ImageFormat.Png)
        End Using
        pics.SpicSrcPath = dir
        pics.SpicSrcFileName = "src"
        pics.SpicSrcFileClass = "png"
        pics.SpicTarPath = dir
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete also removes every file the jobs wrote.
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub PicSaveWritesTheFormatThatTheTargetTypeNames()
        ' A new process starts with both DPI fields at 0, which no setter gives back.
        For Each field In {"dpiwidth", "dpiHeight"}
            ' These field names are private to treatmentpics; if one is renamed, GetField returns
            ' Nothing and SetValue throws.
            GetType(treatmentpics).GetField(field, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, 0)
        Next
        pics.SpicTarFileName = "nodpi"
        pics.SpicTarFileClass = "png"
        pics.picSave()
        Assert.True(File.Exists(Path.Combine(dir, "nodpi.png")))
        pics.SpicDpiWidth = 300
        pics.SpicDpiHeight = 150
        pics.SpicTarFileName = "out"
        For Each type In {"png", "jpg"}
            pics.SpicTarFileClass = type
            pics.picSave()
            Using img As Image = Image.FromFile(Path.Combine(dir, "out." & type))
                ' RawFormat reflects the bytes written, not the extension, and the unchanged
                ' 800×600 size shows that picSave does not resize.
                Assert.Equal(If(type = "png", ImageFormat.Png, ImageFormat.Jpeg), img.RawFormat)
                Assert.Equal(New Size(800, 600), img.Size)
            End Using
        Next
        ' An upper-case type must not produce out.JPG; this check relies on File.Exists telling
        ' out.JPG apart from the out.jpg written above.
        pics.SpicTarFileClass = "JPG"
        pics.picSave()
        Assert.False(File.Exists(Path.Combine(dir, "out.JPG")))
    End Sub

    <Fact>
    Public Sub PicAddTextDrawsTheTextInItsColourAndRewritesTheSourceAsBmp()
        pics.SpicText = "TEXT"
        pics.SpicTextFontname = FontFamily.GenericSansSerif.Name
        pics.SpicTextFontsize = "40"
        pics.SpicTextFontbold = True
        pics.SpicTextFontColor = &HFF
        pics.SpicTextFontColorTrans = 255
        pics.SpicTextpaddingLeft = 150
        pics.SpicTextpaddingTop = 20
        pics.picAddText()
        Dim source As String = Path.Combine(dir, "src.png")
        ' Every BMP file starts with the ASCII bytes BM, so this proves the .png path now holds
        ' BMP data.
        Assert.Equal("BM", Text.Encoding.ASCII.GetString(File.ReadAllBytes(source), 0, 2))
        Dim red As Integer = 0
        Using bmp As New Bitmap(source)
            ' The 101×61 box starts at the padding, 150 and 20; more than 100 strongly red pixels
            ' show that &HFF drew red text there.
            For x As Integer = 150 To 250
                For y As Integer = 20 To 80
                    Dim pixel As Color = bmp.GetPixel(x, y)
                    If pixel.R > 200 And pixel.G < 60 And pixel.B < 60 Then red += 1
                Next
            Next
        End Using
        Assert.True(red > 100, red & " red pixels near the padding")
    End Sub

    <Fact>
    Public Sub PicThumbnailSizesByModeAndCutKeepsTheCentre()
        ' With the 4:3 source, W keeps width 200 and takes height 200×600/800 = 150, H takes width
        ' 150×800/600 = 200, and HW uses both given sizes.
        Assert.Equal(New Size(200, 150), Thumbnail(200, 999, "W").Size)
        Assert.Equal(New Size(200, 150), Thumbnail(999, 150, "H").Size)
        Assert.Equal(New Size(120, 70), Thumbnail(120, 70, "HW").Size)
        Dim cut As Bitmap = Thumbnail(100, 100, "Cut")
        Assert.Equal(New Size(100, 100), cut.Size)
        ' Scaling the full 800-pixel width to 100 would leave blue strips 12.5 pixels wide, so x =
        ' 3 and 96 would read low red; white there shows the sides were cut.
        For Each x In {3, 50, 96}
            Dim pixel As Color = cut.GetPixel(x, 50)
            Assert.True(pixel.R > 200 And pixel.B > 200, "x=" & x & ": " & pixel.ToString())
        Next
    End Sub

    ' Calls picThumbnail into dir/MODE.jpg, checks that the file is JPEG and returns its picture.
    Private Function Thumbnail(width As Integer, height As Integer, mode As String) As Bitmap
        pics.SpicTarFileName = mode
        pics.SpicTarFileClass = "jpg"
        pics.picThumbnail(width, height, mode)
        ' Image.FromFile holds the file open until it is disposed; the Bitmap copy lets Dispose
        ' delete the folder later.
        Using img As Image = Image.FromFile(Path.Combine(dir, mode & ".jpg"))
            Assert.Equal(ImageFormat.Jpeg, img.RawFormat)
            Return New Bitmap(img)
        End Using
    End Function

    <Fact>
    Public Sub DpiSettersRaiseDataErrorOutsideOneTo900AndKeepThePreviousValue()
        Dim messages As New List(Of String)
        AddHandler pics.DataError, Sub(message) messages.Add(message)
        ' The bounds 1 and 900 are accepted without an event.
        pics.SpicDpiWidth = 1
        pics.SpicDpiHeight = 900
        Assert.Empty(messages)
        ' Both values fail for both setters, so four messages arrive and the stored values stay 1
        ' and 900.
        For Each value In {0, 901}
            pics.SpicDpiWidth = value
            pics.SpicDpiHeight = value
        Next
        Assert.Equal(1, pics.SpicDpiWidth)
        Assert.Equal(900, pics.SpicDpiHeight)
        Assert.Equal(4, messages.Count)
        Assert.All(messages, Sub(message) Assert.Equal("打印分辨率最高设置为900，最低设置为1。", message))
        ' Swapping the bounds shows that the two setters store their values independently.
        pics.SpicDpiWidth = 900
        pics.SpicDpiHeight = 1
        Assert.Equal(900, pics.SpicDpiWidth)
        Assert.Equal(1, pics.SpicDpiHeight)
    End Sub

End Class
