' Loads a command bar button's face and mask bitmaps from the program's images\commandbar folder
' and hands them to Office as OLE pictures.
Option Compare Text
Imports System.Drawing
Imports System.Windows.Forms
Public Class IconHelper

    Public Sub New()
        MyBase.New()
    End Sub

    Private Shared Function GetFullIconPathWithoutExtension(ByVal buttonIndex As Integer) As String

        Dim path As String = Connect.GetProgrammPath
        path &= "\images\commandbar\" & Configuration.BUTTON_PICTURE_NAMES(buttonIndex)
        Return path
    End Function

    ''' <summary>
    ''' AxHost.GetIPictureDispFromPicture is protected, so this private subclass exists only to
    ''' reach it; no instance is ever created.
    ''' </summary>
    Private Class MyAxHost
        Inherits AxHost

        Public Sub New()
            MyBase.New("59EE46BA-677D-4d20-BF10-8D8067CB8B33")
        End Sub

        Public Shared Function IPictureDisp(ByVal Image As System.Drawing.Image) As stdole.IPictureDisp

            Return AxHost.GetIPictureDispFromPicture(Image)

        End Function
    End Class

    Public Shared Sub LoadPicture(ByRef button As Microsoft.Office.Core.CommandBarButton, ByVal buttonIndex As Integer)

        If button Is Nothing Then Return

        Dim iconPath As String = GetFullIconPathWithoutExtension(buttonIndex)
        Dim bitmap As String = iconPath & ".bmp"
        Dim mask As String = iconPath & "_mask" & ".bmp"

        ' Both files are opened before the Try, so a missing bitmap throws to the caller; only
        ' failures assigning to the button are swallowed.
        Dim img As Image = Image.FromFile(bitmap)
        Dim imgMask As Image = Image.FromFile(mask)

        Try
            button.Picture = MyAxHost.IPictureDisp(img)
            button.Mask = MyAxHost.IPictureDisp(imgMask)
        Catch e As Exception

        End Try
        ' The pictures hold copies of the bitmaps, so the images and their files are released.
        img.Dispose()
        imgMask.Dispose()

    End Sub

End Class
