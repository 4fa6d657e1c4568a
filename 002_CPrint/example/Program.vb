Imports System.Drawing.Imaging
Imports System.IO

''' <summary>
''' Shows the Composite_Print_Standard control filling a window, laid out with the image files
''' named on the command line and their file names as labels. The control's Register gets the key
''' from the CPRINT_KEY environment variable; without the right key nothing is shown.
''' </summary>
Module Program

    <STAThread()>
    Sub Main(ByVal args() As String)
        Dim frm As New Form With {.Text = "CPrint example", .Size = New Size(900, 700)}
        Dim cprint As New CPrint.Composite_Print_Standard With {.Dock = DockStyle.Fill}
        cprint.Register(Environment.GetEnvironmentVariable("CPRINT_KEY"))
        frm.Controls.Add(cprint)
        AddHandler cprint.CloseClicked, AddressOf frm.Close

        Dim images As New List(Of Image)
        Dim labels As New List(Of String)
        For Each file As String In args
            ' 32bpp ARGB copies, which libgdiplus can rotate safely.
            Using src As Image = Image.FromFile(file)
                Dim copy As New Bitmap(src.Width, src.Height, PixelFormat.Format32bppArgb)
                Using gr As Graphics = Graphics.FromImage(copy)
                    gr.DrawImage(src, 0, 0, src.Width, src.Height)
                End Using
                images.Add(copy)
            End Using
            labels.Add(Path.GetFileName(file))
        Next

        ' Init renders only while the control is visible, so it runs once the form is shown.
        AddHandler frm.Shown, Sub() cprint.Init(images, labels)
        Application.Run(frm)
    End Sub

End Module
