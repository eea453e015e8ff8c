Public Class StartTests
    <Fact>
    Public Sub Start_RestoresSettingsRestartsTheApplicationAndFillsBothLists()
        Using data As New Sandbox()
            data.Install()
            IO.File.WriteAllText(Sandbox.IniFile, "[CentralUniSent EventSink]" & vbLf & "Priority=100" & vbLf & "[CentralUniSent Cluster]" & vbLf & "Name=NODE7" & vbLf)
            Using app As New Running()
                Dim f As InstAllForm = app.Form
                Assert.EndsWith("(DEMO)", app.UI(Function() f.Text))
                Assert.Equal("SRV1.example.local", f.ComputerName)
                Assert.Equal("100", app.UI(Function() f.txtPriority.Text))
                Assert.Equal("NODE7", app.UI(Function() f.txtClusterName.Text))
                Assert.Equal("true", data.App().Value("Running"))
                Assert.Equal(2, app.Rows(f.ListView1).Length)
                Assert.Equal(6, app.Rows(f.ListView2).Length)
                Assert.Equal("INSTALLED", app.UI(Function() f.lblCOMPLUSStatus.Text))
                Assert.Equal("Status: started", app.UI(Function() f.ToolStripStatuslblIdentity.Text))
            End Using
        End Using
    End Sub
End Class
