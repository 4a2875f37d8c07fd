''' <summary>
''' The skin-mode main window: the skin picture, with the command box laid on it at the skin's
''' ImageY and ImageWidth. Answers go to the balloon Form2_0 beside it.
''' </summary>
Public Class Form1_2
    Inherits Form1_0

    Public picWidth As Integer

    Sub New()
        Tag = 2
        FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        MaximizeBox = False
        TextBox2.Visible = False
    End Sub

    Public Overrides Sub Form_View(ByVal FN As String)
        ' Read through a stream, so the backslashes of FN reach the file system as the other paths do.
        BackgroundImage = Image.FromStream(New IO.MemoryStream(IO.File.ReadAllBytes(FN)))
        picWidth = BackgroundImage.Width
        ClientSize = BackgroundImage.Size
        TextBox1.SetBounds((picWidth - Skin_Data.ImageWidth) \ 2, Skin_Data.ImageY, Skin_Data.ImageWidth, TextBox1.Height)
    End Sub

    Private Sub Form1_2_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Load_XY()
    End Sub

End Class
