' Loads image files, optionally picked through a shared open-file dialog, and produces resized
' copies drawn on a white background. A file is read whole into memory and closed before decoding,
' so the file is not held open while the image is in use. ResizeImageWithAspectRatio fits an image
' inside a target size, keeping its proportions and centering it. ImageSizeLimit shrinks an image
' whose larger side exceeds 1280 pixels. The constructor creates the dialog, and each
' BrowseImageFile call reopens it in the folder of the last chosen file.
Imports System.IO
Public Class XMLImageLoadAndResize_SUB

    Private fd As OpenFileDialog
    Private LastopenedFileDirectoryName As String

    Private Const MaxImageSize As Integer = 1280

#Region "Secondary Sub: Load and Resize image SUB(main pack)"
    Public Function LoadPicImageByStreamMethod(ByVal ImageFilePath As String) As Image
        Dim fs As FileStream
        ' ReadWrite sharing lets the file be opened even while another process has it open for
        ' writing.
        fs = New FileStream(ImageFilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        Dim b(0 To fs.Length) As [Byte]
        fs.Read(b, 0, b.Length)
        fs.Close()

        Dim ms As New MemoryStream(b)

        Dim decodedImage As Image = Nothing


        Try
            ' The two True arguments turn on embedded color management and validation of the image
            ' data. Data that cannot be decoded throws, and the caller gets Nothing.
            decodedImage = Image.FromStream(ms, True, True)
        Catch ex As Exception
            Debug.Print(ex.Message)
            ms.Close()

            Return Nothing
        End Try
        ' ms stays open: the image reads from its stream for its whole lifetime.

        Return decodedImage
    End Function

    Public Function LoadImageWithAspectRatio(ByRef sourceImageFilepath As String, ByRef DestImageSize As Size) As Image
        Dim sourceImage As Image

        sourceImage = LoadPicImageByStreamMethod(sourceImageFilepath)

        If sourceImage Is Nothing = True Then Return Nothing

        Dim ReturnImage As Image

        ReturnImage = ResizeImageWithAspectRatio(sourceImage, DestImageSize)
        ' The returned bitmap is a separate drawing, so the decoded source can be disposed here.
        sourceImage.Dispose()

        Return ReturnImage
    End Function

    Public Function ResizeImageWithAspectRatio(ByRef sourceImage As Image, ByRef DestImageSize As Size) As Image

        If sourceImage Is Nothing = True Then Return Nothing

        Dim bitmap As Bitmap = New Bitmap(DestImageSize.Width, DestImageSize.Height)

        Dim g As Graphics = Graphics.FromImage(bitmap)
        Dim srcwidth, srcheight As Single
        Dim destx, desty As Single

        ' Compute how to scale and center the image 
        Dim SourceAspectRatio As Double
        Dim DestAspectRatio As Double
        SourceAspectRatio = sourceImage.Width / sourceImage.Height
        DestAspectRatio = DestImageSize.Width / DestImageSize.Height

        Dim boundingSide As Integer
        ' Chooses which side bounds the fit. A 400x200 source (ratio 2) into 100x100 gives 100/2 =
        ' 50, which is less than 100, so width bounds and the image is drawn at 100x50 with desty
        ' 25. A 200x400 source gives 200 ≥ 100, so height bounds and it is drawn at 50x100 with
        ' destx 25.
        If DestImageSize.Width / SourceAspectRatio >= DestImageSize.Height Then
            boundingSide = DestImageSize.Height
            srcwidth = boundingSide * SourceAspectRatio
            srcheight = boundingSide
        Else
            boundingSide = DestImageSize.Width
            srcwidth = boundingSide
            srcheight = boundingSide / SourceAspectRatio
        End If

        destx = (DestImageSize.Width - srcwidth) / 2
        desty = (DestImageSize.Height - srcheight) / 2


        g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic

        ' White fills the bars on the sides the scaled image does not reach.
        g.Clear(Color.White)

        g.DrawImage(sourceImage, destx, desty, srcwidth, srcheight)
        g.Dispose()

        Return bitmap
    End Function

    Public Function ImageSizeLimit(ByRef sourceImage As Image) As Image

        ' An image within the limit comes back as the same instance. Otherwise a new bitmap is
        ' returned, and the source is left for the caller to dispose.
        If bImageSizeLimit(sourceImage) = False Then Return sourceImage

        ' if the size exceeds the limit, resize it.
        Dim destSize As Size
        ' The larger side is scaled to 1280 and the other side by the same ratio. For example,
        ' 2560x1920 gives ratio 0.5 and 1280x960, while 1000x2000 gives 0.64 and 640x1280. A
        ' square image takes the width branch.
        Dim ratio As Double

        'we will limited by square;
        If sourceImage.Width < sourceImage.Height = True Then
            ratio = (MaxImageSize / sourceImage.Height)
            destSize = New Size(CInt(sourceImage.Width * ratio), CInt(sourceImage.Height * ratio))
        Else
            ratio = (MaxImageSize / sourceImage.Width)
            destSize = New Size(CInt(sourceImage.Width * ratio), CInt(sourceImage.Height * ratio))
        End If


        Dim bitmap As Bitmap = New Bitmap(destSize.Width, destSize.Height)

        Dim g As Graphics = Graphics.FromImage(bitmap)
        Dim destx, desty As Single

        ' The canvas is exactly destSize, so both offsets are 0 and the image fills the whole
        ' bitmap.
        destx = (destSize.Width - destSize.Width) / 2
        desty = (destSize.Height - destSize.Height) / 2

        g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic

        g.Clear(Color.White)

        g.DrawImage(sourceImage, destx, desty, destSize.Width, destSize.Height)
        g.Dispose()

        Return bitmap
    End Function

    'This function only used to confirm the "Size Limit".
    Public Function bImageSizeLimit(ByRef sourceImage As Object) As Boolean

        'Return False = no limit,  True = over the limit
        If sourceImage.Width <= MaxImageSize AndAlso
           sourceImage.Height <= MaxImageSize Then
            ' A side at or under 1280 counts as within the limit, so a 1280x1280 image is not
            ' resized.
            Return False
        End If

        Return True
    End Function

#End Region

#Region "Main Sub. : load and resize image file with dialog box"

    Private Function GetOpenFileDialogImageFilename() As String

        ' An empty string stands for a cancelled dialog, which both BrowseImageFile overloads turn
        ' into Nothing.
        If fd.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Return fd.FileName
        Else
            Return ""
        End If
    End Function

    Public Function BrowseImageFile(ByVal DestImageSize As Size) As Image

        fd.InitialDirectory = LastopenedFileDirectoryName
        Dim sImageFilename As String = GetOpenFileDialogImageFilename()

        If sImageFilename = "" Then
            Return Nothing
        End If

        ' The folder is kept so the next call opens the dialog there.
        LastopenedFileDirectoryName = IO.Path.GetDirectoryName(sImageFilename)

        Return LoadImageWithAspectRatio(sImageFilename, DestImageSize)

    End Function

    Public Function BrowseImageFile() As Image

        fd.InitialDirectory = LastopenedFileDirectoryName
        Dim sImageFilename As String = GetOpenFileDialogImageFilename()

        If sImageFilename = "" Then
            Return Nothing
        End If

        LastopenedFileDirectoryName = IO.Path.GetDirectoryName(sImageFilename)

        ' This overload returns the decoded image at its own size.
        Return LoadPicImageByStreamMethod(sImageFilename)

    End Function

#End Region

    Private Sub initFileDialogBox()
        LastopenedFileDirectoryName = "C:\"

        fd = New OpenFileDialog()
        fd.Title = "Open Image File Dialog"
        fd.InitialDirectory = LastopenedFileDirectoryName
        fd.Filter = "BMP, GIF, JPEG, PNG, TIFF|*.bmp;*.gif;*.jpg;*.png;*.tif " &
        "|All files (*.*)|*.*"
        fd.FilterIndex = 1
        fd.RestoreDirectory = True
    End Sub

    Public Sub New()
        ' The dialog must exist before any BrowseImageFile call sets its InitialDirectory.
        Call initFileDialogBox()

    End Sub

End Class
