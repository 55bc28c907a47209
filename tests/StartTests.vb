''' <summary>
''' Starts the form as a user would and expects the refused licence to be logged and shown as
''' "License Failed", with the inter-company tab removed and login disabled.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub StartedByHandTheRefusedLicenceStopsTheLoginAndTheInterCompanyTab()
        NewLog()
        Dim form As ZenneTec.Form1 = StartForm()

        Assert.Contains("License Failed", Log())
        Assert.Equal("License Failed", form.txtMessage.Text)
        Assert.DoesNotContain(form.TabPage2, form.TabControl1.TabPages.Cast(Of Windows.Forms.TabPage))
        Assert.False(form.btnSageLogin.Enabled)
        form.Dispose()
    End Sub

End Class
