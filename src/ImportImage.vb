' Loads an image file through GDI+ and copies its pixels into byte buffers. The fill buffer holds
' three colour bytes per pixel. For 32-bit images, the key buffer holds the alpha byte repeated
' three times as gray. GetImageByts records the path, size and format, locks the bitmap, and
' copies each row, zero-padded to the four-byte width from ScanAlign. It then unlocks and disposes
' the bitmap. The read-only properties only report what the latest GetImageByts call left behind.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Public Class ImportImage

    Private m_FileName As String
    Private m_Imagewidth As Integer
    Private m_ImageHeight As Integer
    Private m_ImageType As eImageType
    Private m_ImagePixelFormat As eImagePixelFormat
    Private m_FillBytes() As Byte       'Fill array
    Private m_KeyBytes() As Byte        'Key array


    ''' <summary>
    ''' tNon marks any format other than 24-bit RGB or 32-bit RGB/ARGB, and no pixel copy is done
    ''' for it.
    ''' </summary>
    Public Enum eImagePixelFormat
        tNon = 0
        t24_Bit = 1
        t32_Bit = 2
    End Enum

    ''' <summary>
    ''' Stored through ImageType, but GetImageByts never reads it.
    ''' </summary>
    Public Enum eImageType
        tFill = 1
        tKey = 2
    End Enum

    Public Property FileName() As String
        Get
            Return m_FileName
        End Get
        Set(ByVal Value As String)
            m_FileName = Value
        End Set
    End Property

    Public Overridable ReadOnly Property ImageWidth() As Integer
        Get
            Return m_Imagewidth
        End Get
    End Property

    Public Overridable ReadOnly Property ImageHeight() As Integer
        Get
            Return m_ImageHeight
        End Get
    End Property

    Public Overridable Property ImageType() As eImageType
        Get
            Return m_ImageType
        End Get
        Set(ByVal Value As eImageType)
            m_ImageType = Value
        End Set
    End Property


    Public Overridable ReadOnly Property ImagePixelFormat() As eImagePixelFormat
        Get
            Return m_ImagePixelFormat
        End Get
    End Property

    ''' <summary>
    ''' Laid out as Height rows of ScanAlign(Width * 3) bytes each.
    ''' </summary>
    Public Overridable ReadOnly Property FillBytes() As Byte()
        Get
            Return m_FillBytes
        End Get
    End Property

    Public Overridable ReadOnly Property KeyBytes() As Byte()
        Get
            Return m_KeyBytes
        End Get
    End Property

    ''' <summary>
    ''' Returns 1 when the image was read and 0 when any exception occurred. After a failure the
    ''' buffers may hold a partly copied image.
    ''' </summary>
    Public Function GetImageByts(ByVal FileName As String) As Integer
        Dim SA As Long
        Dim X, Y, FCount As Long
        Dim KCount As Long = 0
        Dim LockedPixels As BitmapData = Nothing
        Dim LockedRectangle As Rectangle
        Dim bx As Bitmap = Nothing
        Dim i As Long
        Dim K As Integer

        Try
            m_FileName = FileName

            ' A file that GDI+ does not decode as a Bitmap fails this cast and goes to the Catch,
            ' returning 0.
            bx = DirectCast(Image.FromFile(FileName), Bitmap)
            With bx
                m_Imagewidth = .Width
                m_ImageHeight = .Height

                If .PixelFormat = PixelFormat.Format24bppRgb Then
                    m_ImagePixelFormat = eImagePixelFormat.t24_Bit
                ElseIf .PixelFormat = PixelFormat.Format32bppRgb Or .PixelFormat = PixelFormat.Format32bppArgb Then
                    m_ImagePixelFormat = eImagePixelFormat.t32_Bit
                Else
                    m_ImagePixelFormat = eImagePixelFormat.tNon
                End If

            End With

            ' Output rows are always sized for three bytes per pixel, even for 32-bit input, and
            ' rounded up to a multiple of four. For example, width 5 gives 15, padded to 16.
            SA = ScanAlign(bx.Width * 3)

            'Fill is done In 24 bpp
            'Key Is Single byte, so Grayed 
            If m_ImagePixelFormat = eImagePixelFormat.t24_Bit Then
                ' Every byte kept by Preserve is overwritten below, since each row writes exactly
                ' SA bytes.
                ReDim Preserve m_FillBytes(SA * bx.Height - 1)
                ' A 24-bit picture has no key, so an earlier 32-bit load's key is dropped.
                Erase m_KeyBytes
                LockedRectangle = New Rectangle(0, 0, bx.Width, bx.Height)
                ' Locking in the bitmap's own format lets bytes be read straight from Scan0. GDI+
                ' keeps 24-bit pixels in blue, green, red order, and that order is copied
                ' unchanged.
                LockedPixels = bx.LockBits(LockedRectangle, ImageLockMode.ReadOnly, bx.PixelFormat)

            ElseIf m_ImagePixelFormat = eImagePixelFormat.t32_Bit Then
                ReDim Preserve m_FillBytes(SA * bx.Height - 1)
                ReDim Preserve m_KeyBytes(SA * bx.Height - 1)

                LockedRectangle = New Rectangle(0, 0, bx.Width, bx.Height)
                LockedPixels = bx.LockBits(LockedRectangle, ImageLockMode.ReadOnly, bx.PixelFormat)
            End If

            FCount = 0

            If m_ImagePixelFormat = eImagePixelFormat.t24_Bit Then      'No Key
                For Y = 0 To bx.Height - 1
                    For X = 0 To bx.Width - 1
                        ' Stride steps between source rows because GDI+ pads each scan line. Width
                        ' * 3 would drift off row starts.
                        K = Y * LockedPixels.Stride + X * 3

                        m_FillBytes(FCount) = Marshal.ReadByte(LockedPixels.Scan0, K)
                        m_FillBytes(FCount + 1) = Marshal.ReadByte(LockedPixels.Scan0, K + 1)
                        m_FillBytes(FCount + 2) = Marshal.ReadByte(LockedPixels.Scan0, K + 2)
                        FCount = FCount + 3

                    Next

                    ' Writes SA minus Width * 3 zero bytes, so FCount lands on the next row's
                    ' start. For width 5 this is one byte.
                    For i = (bx.Width * 3) To SA - 1
                        m_FillBytes(FCount) = 0
                        FCount = FCount + 1
                    Next
                Next

            ElseIf m_ImagePixelFormat = eImagePixelFormat.t32_Bit Then
                'Copy the Data to the buffers
                For Y = 0 To bx.Height - 1
                    For X = 0 To bx.Width - 1
                        ' Each source pixel has four bytes, but only the first three go to the
                        ' fill buffer.
                        K = Y * LockedPixels.Stride + X * 4
                        m_FillBytes(FCount) = Marshal.ReadByte(LockedPixels.Scan0, K + 0)
                        m_FillBytes(FCount + 1) = Marshal.ReadByte(LockedPixels.Scan0, K + 1)
                        m_FillBytes(FCount + 2) = Marshal.ReadByte(LockedPixels.Scan0, K + 2)

                        ' The fourth byte, alpha, fills all three key bytes, giving a gray pixel
                        ' in the fill's layout.
                        m_KeyBytes(KCount) = Marshal.ReadByte(LockedPixels.Scan0, K + 3)
                        m_KeyBytes(KCount + 1) = Marshal.ReadByte(LockedPixels.Scan0, K + 3)
                        m_KeyBytes(KCount + 2) = Marshal.ReadByte(LockedPixels.Scan0, K + 3)

                        KCount = KCount + 3
                        FCount = FCount + 3
                    Next

                    For i = (bx.Width * 3) To SA - 1
                        m_FillBytes(FCount) = 0
                        ' FCount and KCount advance together in this branch, so FCount indexes the
                        ' same key slot.
                        m_KeyBytes(FCount) = 0
                        FCount = FCount + 1
                        KCount = KCount + 1
                    Next
                Next

            End If

            ' The lock must be released before Dispose.
            bx.UnlockBits(LockedPixels)
            bx.Dispose()
            Return 1
        Catch ex As Exception
            ' Unlocks only if LockBits succeeded. The printed counters show how far the copy got
            ' before the error.
            If LockedPixels IsNot Nothing Then bx.UnlockBits(LockedPixels)
            Console.WriteLine("K= " & FCount.ToString)
            Console.WriteLine("KeyCount= " & KCount.ToString)

            If bx IsNot Nothing Then bx.Dispose()
            Return 0
        End Try

    End Function

    Private Function ScanAlign(ByVal pWidth As Long) As Long
        ' Adding 3 and then clearing the two low bits rounds up to a multiple of four. For
        ' example, 15 becomes 18, which masks to 16, while 12 stays 12.
        ScanAlign = (pWidth + 3) And &HFFFFFFFC
    End Function

End Class
