Public Class StartTests

    <Fact>
    Public Sub StartFillsSettingsVersionAndLists()
        Using ws As New Workspace
            ws.AddApp("PLATS")
            Dim form = ws.OpenForm()
            Assert.Equal("CALVOTEC AppXtender Image Conversion", form.Text)
            Assert.NotNull(form.Icon)
            Assert.Matches("^Version \d+\.\d+", form.lblVersion.Text)
            Assert.Equal(ws.Server, form.txtSrcSql.Text)
            Assert.Equal("xtender", form.txtSchema.Text)
            Assert.Equal(ws.Logs, form.txtLog.Text)
            Assert.Equal({"", "PLATS"}, form.cboApplication.Items.Cast(Of String))
            Assert.Equal({"", "Clerk", "Recorder"}, form.cboDepartments.Items.Cast(Of String))
            Assert.Equal({"", "DEED"}, form.cboInstruments.Items.Cast(Of String))
            form.Close()
        End Using
    End Sub

End Class
