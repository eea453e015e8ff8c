
''' <summary>
''' Each test opens a Sandbox first and only then starts the form through Running. Whatever the form
''' reads at start-up, such as an installed application or the ini file, therefore has to be in
''' place before the Using app line. Clicks go through app.Click, and controls are read through
''' app.UI. Each test then checks the result twice: on the form, and in the catalog object that
''' data.App() returns. Two tests move CentralUniSent.dll away and put it back in a Finally, so a
''' failing assertion cannot leave the DLL missing for later tests.
''' </summary>
Public Class ComPlusTests
    <Fact>
    Public Sub Install_AddsTheApplicationWithItsComponentAndService()
        Using data As New Sandbox()
            Using app As New Running()
                Dim f As InstAllForm = app.Form
                app.Click(f.btnInstall)
                Assert.Equal("INSTALLED", app.UI(Function() f.lblCOMPLUSStatus.Text))
                Assert.Equal("Uninstall", app.UI(Function() f.btnInstall.Text))
                Assert.Equal("Status: started", app.UI(Function() f.ToolStripStatuslblStatus.Text))
                Assert.True(app.UI(Function() f.ListView1.CheckBoxes AndAlso f.ListView2.CheckBoxes))
                ' The install has chosen the system account for the application's service.
                Assert.Equal(".\localsystem", data.App().Value("ServiceRunAs"))
                ' A Components collection taken from the catalog itself carries no application
                ' key, so it lists the components of every application. Item(0) is the one the
                ' install added to the sandbox's catalog.
                Dim components As COMAdmin.COMAdminCatalogCollection = New COMAdmin.COMAdminCatalogClass().GetCollection("Components")
                components.Populate()
                Assert.Equal("CentralUniSent.CentralUniSent.CentralUniSentCls", components.Item(0).Value("ProgID"))
                ' The component's ApplicationID equals the application's ID, which shows it was
                ' installed under that application.
                Assert.Equal(data.App().Key, components.Item(0).Value("ApplicationID"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub Install_WithoutTheComponentDllLogsItAndLeavesNoApplication()
        Dim dll As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CentralUniSent.dll")
        Using data As New Sandbox()
            ' The DLL is moved before Running, so the check the form makes at start-up already
            ' finds it missing, as the assertion on the next line shows.
            File.Move(dll, dll & ".away")
            Try
                Using app As New Running()
                    Dim f As InstAllForm = app.Form
                    Assert.Contains("CentralUniSent.dll not found", app.UI(Function() f.txtErr.Text))
                    app.Click(f.btnInstall)
                    Assert.Matches("AddComPlusApp - ERROR: .*CentralUniSent.dll not found", app.UI(Function() f.txtErr.Text))
                    Assert.True(app.UI(Function() f.txtErr.Visible))
                    Assert.Null(data.App())
                    Assert.Equal("NOT INSTALLED", app.UI(Function() f.lblCOMPLUSStatus.Text))
                End Using
            Finally
                File.Move(dll & ".away", dll)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub Uninstall_RemovesTheApplication()
        Using data As New Sandbox()
            ' With the application installed before the form starts, the button reads Uninstall,
            ' and one click removes the application.
            data.Install()
            Using app As New Running()
                Dim f As InstAllForm = app.Form
                app.Click(f.btnInstall)
                Assert.Null(data.App())
                Assert.Equal("NOT INSTALLED", app.UI(Function() f.lblCOMPLUSStatus.Text))
                Assert.Equal("Install", app.UI(Function() f.btnInstall.Text))
                Assert.StartsWith("Status: stopped", app.UI(Function() f.ToolStripStatuslblStatus.Text))
                Assert.False(app.UI(Function() f.ListView1.CheckBoxes))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub SystemAccount_ChangesGoThroughTheComponent()
        Dim dll As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CentralUniSent.dll")
        Using data As New Sandbox()
            data.Install()
            data.Register(1)
            data.Mark("testanna")
            ' The ini file is written before Running, because the form reads it at start-up: the
            ' account choice selects the system account radio button, and Priority 7 goes into new
            ' registrations.
            File.WriteAllText(Sandbox.IniFile, "[CentralUniSent Account]" & vbLf & "UseLocalSystemAccount=1" & vbLf & "[CentralUniSent EventSink]" & vbLf & "Priority=7" & vbLf)
            Using app As New Running()
                Dim f As InstAllForm = app.Form
                Assert.True(app.UI(Function() f.RadioButtonSystemAccount.Checked))
                Assert.Equal({True, False}, app.Checks(f.ListView1))
                Assert.Equal("Checked: 1", app.UI(Function() f.lblCheckedMbx.Text))
                app.Toggle(f.ListView1, 1)
                app.Click(f.btnChangeStores)
                ' The newly checked store received a registration carrying the ini's priority of
                ' 7.
                Assert.Equal("7", data.Priority(2))
                app.Toggle(f.ListView2, 3)
                app.Click(f.btnChangeMbx)
                Assert.True(data.IsMarked("testdora"))
                ' Without the component the change cannot be made.
                File.Move(dll, dll & ".away")
                Try
                    ' Toggling the same row again unchecks it, so this click asks for the
                    ' registration made above to be removed.
                    app.Toggle(f.ListView1, 1)
                    Assert.ThrowsAny(Of Exception)(Sub() app.Click(f.btnChangeStores))
                    Assert.True(File.Exists(data.RegItem(2)))
                Finally
                    File.Move(dll & ".away", dll)
                End Try
            End Using
        End Using
    End Sub
End Class
