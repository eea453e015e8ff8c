
''' <summary>
''' Tests of the form's start-up, batch mode, Exit button and status-bar link. Each test builds a
''' Sandbox and sometimes writes the settings INI file. It then starts the program, through Running
''' or as a separate mono process. Finally it checks what start-up read and filled in: the title,
''' the computer and cluster names, the priority, the account choice, the COM+ status and both
''' lists.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub Start_RestoresSettingsRestartsTheApplicationAndFillsBothLists()
        Using data As New Sandbox()
            data.Install()
            ' The INI sections give the event sink priority and the cluster name, which start-up
            ' copies into the text boxes.
            File.WriteAllText(Sandbox.IniFile, "[CentralUniSent EventSink]" & vbLf & "Priority=100" & vbLf & "[CentralUniSent Cluster]" & vbLf & "Name=NODE7" & vbLf)
            Using app As New Running()
                Dim f As InstAllForm = app.Form
                Assert.EndsWith("(DEMO)", app.UI(Function() f.Text))
                ' ComputerName is the short name plus the DNS domain, SRV1 and example.local in
                ' this sandbox.
                Assert.Equal("SRV1.example.local", f.ComputerName)
                Assert.Equal("100", app.UI(Function() f.txtPriority.Text))
                Assert.Equal("NODE7", app.UI(Function() f.txtClusterName.Text))
                ' Start-up starts the installed COM+ application, which the sandbox records as
                ' Running true.
                Assert.Equal("true", data.App().Value("Running"))
                ' The sandbox holds two stores for ListView1 and six mailboxes for ListView2.
                Assert.Equal(2, app.Rows(f.ListView1).Length)
                Assert.Equal(6, app.Rows(f.ListView2).Length)
                Assert.Equal("INSTALLED", app.UI(Function() f.lblCOMPLUSStatus.Text))
                Assert.Equal("Status: started", app.UI(Function() f.ToolStripStatuslblStatus.Text))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub Start_WithoutSettingsFallsBackToTheComputerNameAndTopPriority()
        Using data As New Sandbox()
            ' An empty cluster name falls back to the short computer name, and an unset priority
            ' shows 65535. The value "01" does not select the system account.
            File.WriteAllText(Sandbox.IniFile, "[CentralUniSent Cluster]" & vbLf & "Name=" & vbLf & "[CentralUniSent Account]" & vbLf & "UseLocalSystemAccount=01" & vbLf)
            Using app As New Running()
                Dim f As InstAllForm = app.Form
                Assert.Equal("SRV1", app.UI(Function() f.txtClusterName.Text))
                Assert.Equal("65535", app.UI(Function() f.txtPriority.Text))
                Assert.False(app.UI(Function() f.RadioButtonSystemAccount.Checked))
                Assert.True(app.UI(Function() f.RadioButtonInteractiveUser.Checked))
                Assert.Equal("NOT INSTALLED", app.UI(Function() f.lblCOMPLUSStatus.Text))
                Assert.StartsWith("Status: stopped", app.UI(Function() f.ToolStripStatuslblStatus.Text))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub Start_WhenTheDirectorySearchFails_StillOpensWithEmptyLists()
        Using data As New Sandbox()
            ' Deleting the file named by ADS_DIRECTORY makes the directory search fail. The form
            ' must still open, with both lists empty and enabled.
            File.Delete(Environment.GetEnvironmentVariable("ADS_DIRECTORY"))
            Using app As New Running()
                Dim f As InstAllForm = app.Form
                Assert.Empty(app.Rows(f.ListView1))
                Assert.Empty(app.Rows(f.ListView2))
                Assert.True(app.UI(Function() f.ListView1.Enabled AndAlso f.ListView2.Enabled))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub BatchMode_RefreshesAndClosesByItself()
        Using data As New Sandbox()
            data.Install()
            ' The -b switch runs batch mode in its own mono process. It must exit with code 0
            ' within 60 seconds and leave the COM+ application running.
            Dim info As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "WindowsApplication1.exe") & """ -b")
            info.UseShellExecute = False
            Using program As Process = Process.Start(info)
                Assert.True(program.WaitForExit(60000), "the window did not close by itself")
                Assert.Equal(0, program.ExitCode)
            End Using
            Assert.Equal("true", data.App().Value("Running"))
        End Using
    End Sub

    <Fact>
    Public Sub Exit_ClosesTheWindowAndEndsTheProgram()
        Using data As New Sandbox()
            Using app As New Running()
                ' app.Ended reports whether the program ended after Exit was clicked.
                app.Click(app.Form.btnExit)
                Assert.True(app.Ended())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub WebLink_OpensItsAddressInTheBrowser()
        Using data As New Sandbox()
            ' A shell script named IEXPLORE.EXE, placed first on PATH, writes its arguments to a
            ' .out file so the test can read the address it was given.
            Dim browser As String = Path.Combine(data.Root, "IEXPLORE.EXE")
            File.WriteAllText(browser, "#!/bin/sh" & vbLf & "echo ""$@"" > """ & browser & ".out""" & vbLf)
            Process.Start("chmod", "+x """ & browser & """").WaitForExit()
            Dim sPath As String = Environment.GetEnvironmentVariable("PATH")
            Environment.SetEnvironmentVariable("PATH", data.Root & ":" & sPath)
            Try
                Using app As New Running()
                    app.UI(Sub() app.Form.ToolStripStatuslblWebSite.PerformClick())
                    ' WaitFor polls until the .out file exists and returns its trimmed text.
                    Assert.Equal("http://www.garnovo.com", Running.WaitFor(Function() If(File.Exists(browser & ".out"), File.ReadAllText(browser & ".out").Trim(), Nothing)))
                End Using
            Finally
                ' PATH is restored in Finally so that later tests see the original search path.
                Environment.SetEnvironmentVariable("PATH", sPath)
            End Try
        End Using
    End Sub
End Class
