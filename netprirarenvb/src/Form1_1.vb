''' <summary>
''' The text-mode main window: the command box over the answer line. Load_XY restores its width.
''' </summary>
Public Class Form1_1
    Inherits Form1_0

    Sub New()
        Tag = 1
        FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        MaximizeBox = False
        TextBox1.Dock = System.Windows.Forms.DockStyle.Top
        TextBox2.Dock = System.Windows.Forms.DockStyle.Bottom
        ClientSize = New Size(300, TextBox1.Height + TextBox2.Height)
        MinimumSize = New Size(100, Height)
        MaximumSize = New Size(System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width, Height)
    End Sub

    Public Overrides Sub Form_View(ByVal FN As String)
    End Sub

End Class
