''' <summary>
''' Draws two stones with BStructure and saves each as a PNG in the current folder. Run it from
''' its output folder, which holds the Resources that Class_Structure reads.
''' </summary>
Module Example
    <STAThread>
    Sub Main()
        Dim lstone As New BStructure.Class_Structure
        lstone.UseColor = True
        lstone.StrucureColor = Colors.SaddleBrown
        SavePng(lstone.GetStructure(), "Stone_Color.png")

        Dim ltex As New WriteableBitmap(New PngBitmapDecoder(New Uri(IO.Path.GetFullPath("Resources\Structure_11.png")), BitmapCreateOptions.PreservePixelFormat, BitmapCacheOption.OnLoad).Frames(0))
        Dim lstone2 As New BStructure.Class_Structure(40, 12, 4, ltex)
        lstone2.UseWidthVariation = True
        SavePng(lstone2.GetStructure(), "Stone_Texture.png")
    End Sub

    Private Sub SavePng(ByVal Image As BitmapSource, ByVal FileName As String)
        Dim lenc As New PngBitmapEncoder
        lenc.Frames.Add(BitmapFrame.Create(Image))
        Using lfile As IO.FileStream = IO.File.Create(FileName)
            lenc.Save(lfile)
        End Using
    End Sub
End Module
