''' <summary>
''' Renders a small ZPL label and inspects the label.png it leaves in the working directory: a 400
''' by 400 image, white in the corner, with dark pixels in the top 60 rows, where the field origin
''' at y 50 places the text.
''' </summary>
Public Class ZPLToImageConverterTests

    <Fact>
    Async Function ConvertZPLToImageAsyncDesenhaOTextoAPretoSobreBranco() As Task
        ' Deleting the old file keeps a stale image from an earlier run from passing.
        IO.File.Delete("label.png")
        Try
            Await New ZPLToImageConverter().ConvertZPLToImageAsync("^XA^FO50,50^FDTeste^FS^XZ")
        Catch ex As ComponentModel.Win32Exception When Type.GetType("Mono.Runtime") IsNot Nothing
            ' Debian's Mono can't hand a document to its viewer; the image is written before that.
        End Try

        Using imagem As New Bitmap("label.png")
            Assert.Equal(New Size(400, 400), imagem.Size)
            Assert.Equal(Color.White.ToArgb, imagem.GetPixel(0, 0).ToArgb)
            ' A pixel with brightness below 0.3 counts as dark.
            Dim pretos = From x In Enumerable.Range(0, 400) From y In Enumerable.Range(0, 60) Where imagem.GetPixel(x, y).GetBrightness < 0.3
            Assert.NotEmpty(pretos)
        End Using
    End Function

End Class
