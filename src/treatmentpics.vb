' Loads a picture from a path built from a source directory, name and extension, then either
' re-saves it with a chosen DPI and format, stamps text onto it, or resizes it to JPEG. Callers
' set the path, text, font, colour and DPI properties first, then call picSave, picAddText or
' picThumbnail. Each method reads those settings and does its own loading, drawing and saving.
' Almost every setting lives in a Shared field, so a value set through one instance is seen by all
' instances; only the font colour is per instance.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Drawing

<ComClass()> Public Class treatmentpics

    Private Shared picTarPath As String
    Private Shared picTarFileName As String
    Private Shared picTarFileClass As String
    Private Shared picSrcPath As String
    Private Shared picSrcFileName As String
    Private Shared picSrcFileClass As String
    '以下为文字设置信息
    Private Shared picText As String
    Private Shared picTextFontname As String
    Private Shared picTextFontsize As String
    Private Shared picTextFontbold As Boolean
    Private Shared picTextFontItalic As Boolean
    Private Shared picTextFontUnderline As Boolean
    Private Shared picTextFontStrikethru As Boolean
    ''' <summary>
    ''' The only per-instance setting. picAddText reads it as a colour packed with red in the lowest
    ''' byte, green in the next and blue in the third.
    ''' </summary>
    Private picTextFontColor As Integer
    Private Shared picTextpaddingLeft As Integer
    Private Shared picTextpaddingTop As Integer
    ''' <summary>
    ''' Used as the alpha channel of the text brush, so it must be 0 to 255 or Color.FromArgb
    ''' throws; 0 draws invisible text.
    ''' </summary>
    Private Shared picTextFontColorTrans As Integer

    ''' <summary>
    ''' Raised only by the DPI setters when they reject a value; the handler gets the message and
    ''' the old value stays.
    ''' </summary>
    Public Event DataError(ByVal sErrorMsg As String)

    ''' <summary>
    ''' Zero until set, which picSave treats as keeping the source picture's resolution.
    ''' </summary>
    Private Shared dpiwidth As Integer
    Private Shared dpiHeight As Integer

    ' 目标目录
    Public Property SpicTarPath() As String
        Get
            Return picTarPath
        End Get
        Set(ByVal value As String)
            picTarPath = value
        End Set
    End Property

    ' 目标文件名
    Public Property SpicTarFileName() As String
        Get
            Return picTarFileName
        End Get
        Set(ByVal value As String)
            picTarFileName = value
        End Set
    End Property

    ' 目标文件类型
    Public Property SpicTarFileClass() As String
        Get
            Return picTarFileClass
        End Get
        Set(ByVal value As String)
            picTarFileClass = value
        End Set
    End Property

    ' 图片来源目录
    Public Property SpicSrcPath() As String
        Get
            Return picSrcPath
        End Get
        Set(ByVal value As String)
            picSrcPath = value
        End Set
    End Property


    ' 图片来源文件名
    Public Property SpicSrcFileName() As String
        Get
            Return picSrcFileName
        End Get
        Set(ByVal value As String)
            picSrcFileName = value
        End Set
    End Property

    ' 图片来源文件类型
    Public Property SpicSrcFileClass() As String
        Get
            Return picSrcFileClass
        End Get
        Set(ByVal value As String)
            picSrcFileClass = value
        End Set
    End Property


    '水印、或打印的文字内容
    Public Property SpicText() As String
        Get
            Return picText
        End Get
        Set(ByVal value As String)
            picText = value
        End Set
    End Property

    '文字的字体
    Public Property SpicTextFontname() As String
        Get
            Return picTextFontname
        End Get
        Set(ByVal value As String)
            picTextFontname = value
        End Set
    End Property

    '文字大小
    Public Property SpicTextFontsize() As String
        Get
            Return picTextFontsize
        End Get
        Set(ByVal value As String)
            picTextFontsize = value
        End Set
    End Property

    '粗体
    Public Property SpicTextFontbold() As Boolean
        Get
            Return picTextFontbold
        End Get
        Set(ByVal value As Boolean)
            picTextFontbold = value
        End Set
    End Property

    '斜体
    Public Property SpicTextFontItalic() As Boolean
        Get
            Return picTextFontItalic
        End Get
        Set(ByVal value As Boolean)
            picTextFontItalic = value
        End Set
    End Property

    '下划线
    Public Property SpicTextFontUnderline() As Boolean
        Get
            Return picTextFontUnderline
        End Get
        Set(ByVal value As Boolean)
            picTextFontUnderline = value
        End Set
    End Property

    '删除线
    Public Property SpicTextFontStrikethru() As Boolean
        Get
            Return picTextFontStrikethru
        End Get
        Set(ByVal value As Boolean)
            picTextFontStrikethru = value
        End Set
    End Property

    '字体颜色
    Public Property SpicTextFontColor() As Integer
        Get
            Return picTextFontColor
        End Get
        Set(ByVal value As Integer)
            picTextFontColor = value
        End Set
    End Property

    '文字填补
    Public Property SpicTextpaddingLeft() As Integer
        Get
            Return picTextpaddingLeft
        End Get
        Set(ByVal value As Integer)
            picTextpaddingLeft = value
        End Set
    End Property

    '文字段落填补
    Public Property SpicTextpaddingTop() As Integer
        Get
            Return picTextpaddingTop
        End Get
        Set(ByVal value As Integer)
            picTextpaddingTop = value
        End Set
    End Property

    '文字颜色透明度
    Public Property SpicTextFontColorTrans() As Integer
        Get
            Return picTextFontColorTrans
        End Get
        Set(ByVal value As Integer)
            picTextFontColorTrans = value
        End Set
    End Property

    '分辨率水平
    Public Property SpicDpiWidth() As Integer
        Get
            Return dpiwidth
        End Get
        Set(ByVal value As Integer)
            ' Accepts 1 to 900 inclusive; anything else leaves the previous value unchanged and
            ' raises DataError instead of throwing.
            If value > 0 And value <= 900 Then
                dpiwidth = value
            Else
                RaiseEvent DataError("打印分辨率最高设置为900，最低设置为1。")
            End If
        End Set
    End Property

    '分辨率垂直
    Public Property SpicDpiHeight() As Integer
        Get
            Return dpiHeight
        End Get
        Set(ByVal value As Integer)
            ' Same 1 to 900 rule as the horizontal setter.
            If value > 0 And value <= 900 Then
                dpiHeight = value
            Else
                RaiseEvent DataError("打印分辨率最高设置为900，最低设置为1。")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Joins directory, name and extension, e.g. path C:\out, name a and class png give
    ''' C:\out\a.png; the dot is added here, so the class is given without one.
    ''' </summary>
    Public ReadOnly Property picTarFullName() As String
        Get
            ' The separator is the platform's directory separator (a backslash on Windows).
            ' Trim strips only the ends of the whole path.
            Return Trim(picTarPath & IO.Path.DirectorySeparatorChar & picTarFileName & "." & picTarFileClass)
        End Get
    End Property
    Public ReadOnly Property picSrcFullName() As String
        Get
            Return Trim(picSrcPath & IO.Path.DirectorySeparatorChar & picSrcFileName & "." & picSrcFileClass)
        End Get
    End Property

    Public Sub picSave()
        ' This Bitmap keeps the source file locked until the Dispose at the end, unlike
        ' picThumbnail, which releases it before saving.
        Dim pic As New Bitmap(picSrcFullName)
        ' Changes only the DPI metadata, not the pixel dimensions. A DPI that was never set keeps
        ' the source picture's own.
        pic.SetResolution(If(SpicDpiWidth > 0, SpicDpiWidth, pic.HorizontalResolution), If(SpicDpiHeight > 0, SpicDpiHeight, pic.VerticalResolution))
        ' Matched case-sensitively against these exact lowercase names; any other class, such as
        ' "jpeg" or "PNG", saves nothing and the picture is only disposed.
        Select Case SpicTarFileClass
            Case "jpg"
                pic.Save(picTarFullName, ImageFormat.Jpeg)
            Case "bmp"
                pic.Save(picTarFullName, ImageFormat.Bmp)
            Case "emf"
                pic.Save(picTarFullName, ImageFormat.Emf)
            Case "gif"
                pic.Save(picTarFullName, ImageFormat.Gif)
            Case "png"
                pic.Save(picTarFullName, ImageFormat.Png)
            Case "tiff"
                pic.Save(picTarFullName, ImageFormat.Tiff)
            Case "wmf"
                pic.Save(picTarFullName, ImageFormat.Wmf)
        End Select
        pic.Dispose()
    End Sub

    '添加文字水印
    Public Sub picAddText()
        ' The size string is parsed with the current culture, and a non-numeric size throws before
        ' any file is opened.
        Dim textFont As New Font(SpicTextFontname, Single.Parse(SpicTextFontsize))
        Dim fstyle As FontStyle = FontStyle.Regular
        Dim drawphoto As System.Drawing.Image
        Dim srcImg As Bitmap
        Dim g As Graphics
        '文字颜色
        Dim brush As New SolidBrush(Color.FromArgb(Me.SpicTextFontColorTrans, Me.SpicTextFontColor Mod 256, (SpicTextFontColor And 65280) / 256 Mod 256, (SpicTextFontColor And 16711680) / 65536))
        Dim Transparent As Integer = 100 '透明度0-100


        '设置文字属性
        If picTextFontbold Then fstyle = fstyle Or FontStyle.Bold
        If picTextFontItalic Then fstyle = fstyle Or FontStyle.Italic
        If picTextFontUnderline Then fstyle = fstyle Or FontStyle.Underline
        If picTextFontStrikethru Then fstyle = fstyle Or FontStyle.Strikeout

        ' A Font cannot be restyled in place, so a styled copy replaces the base font, which is
        ' disposed at once.
        Dim styledFont As New Font(textFont, fstyle)
        textFont.Dispose()
        textFont = styledFont

        drawphoto = Image.FromFile(picSrcFullName)
        ' Redrawing into a new Bitmap of the same pixel size gives a surface Graphics can draw on
        ' even when the source is an indexed format.
        srcImg = New Bitmap(drawphoto.Width, drawphoto.Height)
        g = Graphics.FromImage(srcImg)
        g.DrawImage(drawphoto, New Rectangle(0, 0, drawphoto.Width, drawphoto.Height))

        ' Text starts at the padding offsets from the top-left corner; text beyond the edges is
        ' clipped.
        g.DrawString(SpicText, textFont, brush, picTextpaddingLeft, picTextpaddingTop)
        g.Dispose()
        brush.Dispose()
        textFont.Dispose()

        ' Must come before the save: the image from Image.FromFile keeps the source file locked,
        ' and writing to that same path would fail.
        drawphoto.Dispose()
        ' Writes BMP data over the source file itself, whatever its extension; the target path
        ' properties are not used here.
        srcImg.Save(picSrcFullName, ImageFormat.Bmp)

        srcImg.Dispose()
    End Sub

    '改变图片尺寸
    Public Sub picThumbnail(ByVal width As Integer, ByVal height As Integer, ByVal mode As String)
        Dim srcImgFull As Image = Image.FromFile(picSrcFullName)
        Dim returnBitmap As Bitmap
        Dim bitmapG As Graphics

        Dim outWidth As Integer
        Dim outHeight As Integer
        Dim sourceWidth As Integer
        Dim sourceHeight As Integer
        Dim x As Integer = 0
        Dim y As Integer = 0

        outWidth = width
        outHeight = height

        sourceWidth = srcImgFull.Width
        sourceHeight = srcImgFull.Height

        ' HW, and any unrecognised mode, stretches to exactly width by height.
        Select Case (mode)
            Case "HW"
            Case "W"
                ' Keeps the aspect ratio from the width: an 800x600 source at width 200 gives
                ' height 600*200/800 = 150. The Double result is rounded when stored in the
                ' Integer.
                outHeight = ((sourceHeight * outWidth) / sourceWidth)
            Case "H"
                outWidth = ((sourceWidth * outHeight) / sourceHeight)
            Case "Cut"
                ' Crops the source to the target's aspect before scaling. For 800x600 into
                ' 200x200, 1.33 > 1, so a 600-wide band is taken from x = (800-600)/2 = 100,
                ' cutting equal strips from left and right.
                If ((sourceWidth / sourceHeight) > (outWidth / outHeight)) Then
                    sourceWidth = ((sourceHeight * outWidth) / outHeight)
                    y = 0
                    x = ((srcImgFull.Width - sourceWidth) / 2)
                Else
                    ' A source narrower than the target's ratio is cut at top and bottom instead,
                    ' centred the same way.
                    sourceHeight = ((sourceWidth * outHeight) / outWidth)
                    x = 0
                    y = ((srcImgFull.Height - sourceHeight) / 2)
                End If
        End Select

        ' Width and height must both come out positive, or the Bitmap constructor throws.
        returnBitmap = New Bitmap(outWidth, outHeight)
        bitmapG = Graphics.FromImage(returnBitmap)

        bitmapG.InterpolationMode = InterpolationMode.High
        bitmapG.SmoothingMode = SmoothingMode.HighQuality
        bitmapG.Clear(Color.Transparent)

        ' Maps the chosen source rectangle, the whole picture or the centred crop, onto the entire
        ' output bitmap.
        bitmapG.DrawImage(srcImgFull, New Rectangle(0, 0, outWidth, outHeight), New Rectangle(x, y, sourceWidth, sourceHeight), GraphicsUnit.Pixel)

        ' Releases the source file's lock first, so the target may be the source itself.
        srcImgFull.Dispose()
        ' Always writes JPEG data to the target path, whatever SpicTarFileClass says.
        returnBitmap.Save(picTarFullName, ImageFormat.Jpeg)

        returnBitmap.Dispose()
        bitmapG.Dispose()
    End Sub

End Class
