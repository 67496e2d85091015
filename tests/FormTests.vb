''' <summary>
''' Builds frmDummy and checks the designer bounds of the control AxLEAD1. It then shows the form
''' and pumps messages with DoEvents so that visibility and containment hold on a live window before
''' it closes.
''' </summary>
Public Class FormTests
    Inherits GBasicTest

    <Fact>
    Public Sub TheFormWithTheImagingControlOpens()
        Using form As New frmDummy()
            Dim control As Windows.Forms.Control = form.Controls("AxLEAD1")
            Assert.Equal(New Drawing.Rectangle(42, 27, 67, 50), control.Bounds)
            form.Show()
            Windows.Forms.Application.DoEvents()
            Assert.True(form.Visible)
            Assert.True(control.Visible)
            Assert.True(form.ClientRectangle.Contains(control.Bounds))
            form.Close()
        End Using
    End Sub
End Class
