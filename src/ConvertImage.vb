' Image to stdole.IPictureDisp for Office, through AxHost's protected converter.
Public Class ConvertImage
    Inherits AxHost

    Private Sub New()
        MyBase.New(String.Empty)
    End Sub

    Public Shared Function Convert(ByVal image As Image) As stdole.IPictureDisp
        ' GetIPictureDispFromPicture is protected on AxHost, so only a subclass can call it; the
        ' private constructor stops callers from making an instance.
        Return CType(GetIPictureDispFromPicture(image), stdole.IPictureDisp)
    End Function
End Class

Public Class PictureConverter
    Public Shared Function IconToPictureDisp(ByVal icon As Icon) As stdole.IPictureDisp
        Return ConvertImage.Convert(icon.ToBitmap())
    End Function
End Class
