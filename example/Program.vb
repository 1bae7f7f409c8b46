''' <summary>
''' A COM client of the library: creates ComImportImage late-bound by its ProgId and prints what
''' it makes of each picture file named on the command line.
''' </summary>
Module Program

    Sub Main(ByVal Args() As String)
        Dim Importer As Object = CreateObject("BrabeZa.ComImportImage")

        For Each FileName As String In Args
            Console.WriteLine(FileName & ": " & Importer.ImportImage(FileName).ToString)
            Console.WriteLine("  " & Importer.ImageWidth & " x " & Importer.ImageHeight & ", " & Importer.ImagePixelFormat.ToString)
            PrintBuffer("Fill", Importer.FillBytes, Importer.ImageWidth)
            PrintBuffer("Key", Importer.KeyBytes, Importer.ImageWidth)
        Next
    End Sub

    ''' <summary>
    ''' Prints the buffer's length and its first row, which is the width's 3 bytes a pixel rounded
    ''' up to a multiple of 4.
    ''' </summary>
    Private Sub PrintBuffer(ByVal Name As String, ByVal Buffer() As Byte, ByVal Width As Integer)
        If Buffer Is Nothing Then Return
        Dim RowLength As Integer = Math.Min(((Width * 3 + 3) \ 4) * 4, Buffer.Length)
        Console.WriteLine("  " & Name & ": " & Buffer.Length & " bytes, first row " & BitConverter.ToString(Buffer, 0, RowLength))
    End Sub

End Module
