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
            PrintBuffer("Fill", Importer.FillBytes, Importer.ImageHeight)
            PrintBuffer("Key", Importer.KeyBytes, Importer.ImageHeight)
        Next
    End Sub

    ''' <summary>
    ''' Prints the buffer's length and its first row; all rows are the same length.
    ''' </summary>
    Private Sub PrintBuffer(ByVal Name As String, ByVal Buffer() As Byte, ByVal Height As Integer)
        If Buffer Is Nothing Then Return
        Console.WriteLine("  " & Name & ": " & Buffer.Length & " bytes, first row " & BitConverter.ToString(Buffer, 0, Buffer.Length \ Height))
    End Sub

End Module
