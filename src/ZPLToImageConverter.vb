Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO

Public Class ZPLToImageConverter

    Private Function ConvertZPLToImageBytes(zpl As String) As Byte()
        Dim labelWidth As Integer = 400  ' Largura da imagem
        Dim labelHeight As Integer = 400 ' Altura da imagem

        Dim bitmap As New Bitmap(labelWidth, labelHeight)
        Using g As Graphics = Graphics.FromImage(bitmap), font As New Font("Arial", 12)
            ' A new Bitmap starts transparent, so without this fill the saved PNG would have a
            ' transparent background.
            g.FillRectangle(Brushes.White, 0, 0, labelWidth, labelHeight)
            ' The ZPL is drawn as raw text, not read as label commands, and anything past the
            ' 400x400 square is cut off.
            g.DrawString(zpl, font, Brushes.Black, New PointF(10, 10))
        End Using

        ' Convertendo para array de bytes
        Using ms As New MemoryStream()
            bitmap.Save(ms, ImageFormat.Png)
            bitmap.Dispose()
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Every call overwrites the same relative file in the working folder, and the console shows
    ''' only that relative name.
    ''' </summary>
    Public Async Function ConvertZPLToImageAsync(zpl As String) As Task

        ' Executando a conversão de forma assíncrona
        Dim imageBytes As Byte() = Await Task.Run(Function() ConvertZPLToImageBytes(zpl))

        ' Nome do arquivo para salvar a imagem
        Dim imagePath As String = "label.png"

        ' Salvando a imagem de forma assíncrona
        Await SaveImageAsync(imageBytes, imagePath)

        ' Abrindo a imagem para visualização
        Process.Start(imagePath)

        Console.WriteLine("A imagem foi salva em: " & imagePath)

    End Function

    Private Async Function SaveImageAsync(imageBytes As Byte(), imagePath As String) As Task
        Await Task.Run(Sub() File.WriteAllBytes(imagePath, imageBytes))
    End Function

End Class
