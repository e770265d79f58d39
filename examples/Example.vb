' Does a caller's part: creates treatmentpics, handles DataError and calls each job once.
' mono Example.exe SOURCE TARGETDIR TYPE DPI MODE TEXT
Module Example

    Private WithEvents pics As New treatmentpics
    Private dataErrorMessage As String

    ''' <summary>
    ''' Only the latest message is kept; Main reads it right after the DPI setters, because the
    ''' event handler runs inside the setter call.
    ''' </summary>
    Private Sub pics_DataError(ByVal sErrorMsg As String) Handles pics.DataError
        dataErrorMessage = sErrorMsg
    End Sub

    Function Main(ByVal args As String()) As Integer
        ' GetFullPath resolves a relative SOURCE against the current directory, so
        ' GetDirectoryName yields a folder even for a bare file name.
        Dim source As String = Path.GetFullPath(args(0))
        Dim name As String = Path.GetFileNameWithoutExtension(source)
        pics.SpicSrcPath = Path.GetDirectoryName(source)
        pics.SpicSrcFileName = name
        ' TrimStart drops the leading dot, so photo.png gives png.
        pics.SpicSrcFileClass = Path.GetExtension(source).TrimStart("."c)
        pics.SpicTarPath = args(1)
        pics.SpicTarFileName = name
        pics.SpicTarFileClass = args(2)

        pics.SpicDpiWidth = args(3)
        pics.SpicDpiHeight = args(3)
        ' A rejected DPI value sets the message, and the program exits with code 1 before any job
        ' runs.
        If dataErrorMessage IsNot Nothing Then
            Console.WriteLine(dataErrorMessage)
            Return 1
        End If

        pics.picSave()
        Console.WriteLine(pics.picTarFullName)

        ' Renaming the target keeps the thumbnail, for example photo_thumb.jpg, from overwriting
        ' the picSave output.
        pics.SpicTarFileName = name & "_thumb"
        pics.SpicTarFileClass = "jpg"
        pics.picThumbnail(160, 120, args(4))
        Console.WriteLine(pics.picTarFullName)

        pics.SpicText = args(5)
        pics.SpicTextFontname = FontFamily.GenericSansSerif.Name
        pics.SpicTextFontsize = "12"
        pics.SpicTextFontbold = True
        pics.SpicTextFontColor = &HFF
        pics.SpicTextFontColorTrans = 255
        pics.SpicTextpaddingLeft = 10
        pics.SpicTextpaddingTop = 10
        pics.picAddText()
        Console.WriteLine(pics.picSrcFullName)
        Return 0
    End Function

End Module
