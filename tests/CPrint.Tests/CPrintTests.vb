Imports System.Reflection
Imports CPrint

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class CPrintTests
    <Fact>
    Public Sub Smoke()
        Dim frm As New Form With {.Size = New Size(900, 700)}
        Dim cp As New Composite_Print_Standard With {.Dock = DockStyle.Fill}
        frm.Controls.Add(cp)
        frm.Show()
        Application.DoEvents()
        Assert.Equal("Full Page Images", cp.tlbLayout.DropDownItems(5).Text)
        frm.Close()
    End Sub
End Class
