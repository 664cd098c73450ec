''' <summary>
''' The two places where iTextSharp.LGPLv2.Core, the served port of iTextSharp, differs from the
''' iTextSharp that Gerar was written against: barcode images come back as SkiaSharp bitmaps, and
''' PdfSmartCopy has no AddDocument.
''' </summary>
Module ITextSharpPort

    ''' <summary>Writes the bitmap as PNG, the only format that Gerar asks for.</summary>
    <System.Runtime.CompilerServices.Extension>
    Sub Save(bitmap As SkiaSharp.SKBitmap, stream As System.IO.Stream, format As System.Drawing.Imaging.ImageFormat)
        bitmap.Encode(SkiaSharp.SKEncodedImageFormat.Png, 100).SaveTo(stream)
    End Sub

    ''' <summary>Copies every page of the reader, in order.</summary>
    <System.Runtime.CompilerServices.Extension>
    Sub AddDocument(copy As iTextSharp.text.pdf.PdfCopy, reader As iTextSharp.text.pdf.PdfReader)
        For i As Integer = 1 To reader.NumberOfPages
            copy.AddPage(copy.GetImportedPage(reader, i))
        Next
    End Sub

End Module
