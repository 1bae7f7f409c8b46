Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports BrabeZa.ImportImage
Imports Xunit

''' <summary>
''' Each test draws its own small pictures into a temporary folder, imports them and checks the
''' buffers byte by byte.
''' </summary>
Public Class ImportImageTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets a fresh folder under the temp path, because xUnit builds a new instance of
    ''' this class for every test and runs the constructor before it and Dispose after it.
    ''' </summary>
    Private ReadOnly m_Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Public Sub New()
        Directory.CreateDirectory(m_Folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Recursive delete, so any pictures saved in the folder go with it.
        Directory.Delete(m_Folder, True)
    End Sub

    ''' <summary>
    ''' Saves a picture with one row of colours for each row given, and returns its path.
    ''' </summary>
    Private Function SavePicture(ByVal Name As String, ByVal Format As PixelFormat, ByVal FileFormat As ImageFormat, ByVal ParamArray Rows()() As Color) As String
        Dim FileName As String = Path.Combine(m_Folder, Name)
        ' The width comes from the first row, so every row must be the same length and at least
        ' one row must be given.
        Using Picture As New Bitmap(Rows(0).Length, Rows.Length, Format)
            For Y As Integer = 0 To Rows.Length - 1
                For X As Integer = 0 To Rows(Y).Length - 1
                    Picture.SetPixel(X, Y, Rows(Y)(X))
                Next
            Next
            ' The file format decides what is read back: a 24-bit bitmap stays 24-bit, while the
            ' GIF saved in RefusesMissingFileAndOtherPixelFormats comes back indexed.
            Picture.Save(FileName, FileFormat)
        End Using
        Return FileName
    End Function

    <Fact>
    Public Sub Imports24BitPictureAsPaddedBlueGreenRedRows()
        Dim FileName As String = SavePicture("fill.bmp", PixelFormat.Format24bppRgb, ImageFormat.Bmp,
            {Color.FromArgb(10, 20, 30), Color.FromArgb(40, 50, 60), Color.FromArgb(70, 80, 90)},
            {Color.FromArgb(1, 2, 3), Color.FromArgb(4, 5, 6), Color.FromArgb(7, 8, 9)})
        Dim Importer As New ImportImage
        ' A 32-bit picture is imported first, so the KeyBytes check below shows that a later
        ' 24-bit import leaves no key buffer behind.
        Importer.GetImageByts(SavePicture("earlier.png", PixelFormat.Format32bppArgb, ImageFormat.Png, {Color.Red}))

        Assert.Equal(1, Importer.GetImageByts(FileName))
        Assert.Equal(FileName, Importer.FileName)
        Assert.Equal(3, Importer.ImageWidth)
        Assert.Equal(2, Importer.ImageHeight)
        Assert.Equal(eImagePixelFormat.t24_Bit, Importer.ImagePixelFormat)
        ' Each pixel is stored as blue, green, red, so 3 pixels take 9 bytes, and each row is
        ' padded with zeros to 12, the next multiple of 4.
        Assert.Equal(New Byte() {30, 20, 10, 60, 50, 40, 90, 80, 70, 0, 0, 0,
                                 3, 2, 1, 6, 5, 4, 9, 8, 7, 0, 0, 0}, Importer.FillBytes)
        Assert.Null(Importer.KeyBytes)
    End Sub

    <Fact>
    Public Sub Imports32BitPictureWithAlphaAsFillAndKey()
        Dim FileName As String = SavePicture("key.png", PixelFormat.Format32bppArgb, ImageFormat.Png,
            {Color.FromArgb(255, 10, 20, 30), Color.FromArgb(128, 40, 50, 60)},
            {Color.FromArgb(0, 0, 0, 0), Color.FromArgb(64, 100, 110, 120)})
        Dim Importer As New ImportImage

        Assert.Equal(1, Importer.GetImageByts(FileName))
        Assert.Equal(eImagePixelFormat.t32_Bit, Importer.ImagePixelFormat)
        ' Alpha is left out of the fill bytes, and the colour is not scaled by it: the pixel with
        ' alpha 128 still gives 60, 50, 40. The fully transparent pixel gives zeros. Two pixels
        ' take 6 bytes, padded to 8.
        Assert.Equal(New Byte() {30, 20, 10, 60, 50, 40, 0, 0,
                                 0, 0, 0, 120, 110, 100, 0, 0}, Importer.FillBytes)
        ' The key repeats each pixel's alpha three times, using the same padded layout as the
        ' fill.
        Assert.Equal(New Byte() {255, 255, 255, 128, 128, 128, 0, 0,
                                 0, 0, 0, 64, 64, 64, 0, 0}, Importer.KeyBytes)
    End Sub

    <Fact>
    Public Sub RefusesMissingFileAndOtherPixelFormats()
        Dim Importer As New ImportImage

        Assert.Equal(0, Importer.GetImageByts(Path.Combine(m_Folder, "missing.png")))
        ' The importer reports the indexed GIF as tNon and returns 0, just as it does for the
        ' missing file.
        Assert.Equal(0, Importer.GetImageByts(SavePicture("indexed.gif", PixelFormat.Format24bppRgb, ImageFormat.Gif, {Color.Red})))
        Assert.Equal(eImagePixelFormat.tNon, Importer.ImagePixelFormat)
    End Sub

    <Fact>
    Public Sub ComClientImportsThroughCreateObject()
        Dim FileName As String = SavePicture("com.png", PixelFormat.Format32bppArgb, ImageFormat.Png, {Color.FromArgb(128, 40, 50, 60)})
        ' This only works once the COM class is registered. Late binding returns Object, so the
        ' checks below compare boxed values.
        Dim Importer As Object = CreateObject("BrabeZa.ComImportImage")

        Assert.Equal(Of Object)(1, Importer.ImportImage(FileName))
        Assert.Equal(Of Object)(1, Importer.ImageWidth)
        Assert.Equal(Of Object)(1, Importer.ImageHeight)
        Assert.Equal(Of Object)(eImagePixelFormat.t32_Bit, Importer.ImagePixelFormat)
        Assert.Equal(New Byte() {60, 50, 40, 0}, DirectCast(Importer.FillBytes, Byte()))
        Assert.Equal(New Byte() {128, 128, 128, 0}, DirectCast(Importer.KeyBytes, Byte()))
        ' ImageType is written and then read back through COM to check that the property keeps the
        ' value.
        Importer.ImageType = eImageType.tKey
        Assert.Equal(Of Object)(eImageType.tKey, Importer.ImageType)
    End Sub

    <Fact>
    Public Sub RowsOfFourPixelsNeedNoPaddingAndStartAtTheSourceStride()
        Dim FileName As String = SavePicture("wide.png", PixelFormat.Format32bppArgb, ImageFormat.Png,
            Enumerable.Repeat(Color.FromArgb(255, 1, 2, 3), 4).ToArray(),
            Enumerable.Repeat(Color.FromArgb(128, 4, 5, 6), 4).ToArray())
        Dim Importer As New ImportImage

        Assert.Equal(1, Importer.GetImageByts(FileName))
        ' Four pixels take 12 bytes, a multiple of 4, so nothing is padded. The second row starts
        ' at byte 16 of the 32-bit source, not byte 12, which shows the source rows are read by
        ' their own stride.
        Assert.Equal(New Byte() {3, 2, 1, 3, 2, 1, 3, 2, 1, 3, 2, 1,
                                 6, 5, 4, 6, 5, 4, 6, 5, 4, 6, 5, 4}, Importer.FillBytes)
        Assert.Equal(New Byte() {255, 255, 255, 255, 255, 255, 255, 255, 255, 255, 255, 255,
                                 128, 128, 128, 128, 128, 128, 128, 128, 128, 128, 128, 128}, Importer.KeyBytes)
    End Sub

    <Fact>
    Public Sub SmallerPictureShrinksTheBuffers()
        Dim Importer As New ImportImage
        Importer.GetImageByts(SavePicture("large.png", PixelFormat.Format32bppArgb, ImageFormat.Png, {Color.Red, Color.Red}, {Color.Red, Color.Red}))

        Assert.Equal(1, Importer.GetImageByts(SavePicture("small.png", PixelFormat.Format32bppArgb, ImageFormat.Png, {Color.Blue})))
        ' Color.Blue gives blue, green, red as 255, 0, 0, plus one padding byte, so the 1 x 1
        ' picture leaves 4-byte buffers after the 2 x 2 one.
        Assert.Equal(New Byte() {255, 0, 0, 0}, Importer.FillBytes)
        Assert.Equal(New Byte() {255, 255, 255, 0}, Importer.KeyBytes)
    End Sub

End Class
