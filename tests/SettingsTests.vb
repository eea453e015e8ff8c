
''' <summary>
''' Walks the settings panel from a start without an INI. Typing 70000 into the priority box turns
''' it red and enables Change and Reset, and a key-up, raised by calling the protected OnKeyUp
''' through reflection, clamps the value to 65535. Reset brings back 65535, the computer name SRV1
''' and the interactive account. Change then writes Priority, the trimmed cluster name and
''' UseLocalSystemAccount=0 into the INI, trims the box itself, turns the priority box black and
''' disables Change.
''' </summary>
Public Class SettingsTests
    <Fact>
    Public Sub Settings_EditClampResetAndChangeSavesToTheIni()
        Using data As New Sandbox()
            Using app As New Running()
                Dim f As InstAllForm = app.Form
                Dim keyUp As MethodInfo = GetType(Control).GetMethod("OnKeyUp", BindingFlags.NonPublic Or BindingFlags.Instance)
                app.UI(Sub() f.txtPriority.Text = "70000")
                Assert.True(app.UI(Function() f.txtPriority.ForeColor = Color.Red AndAlso f.btnChangeSettings.Enabled AndAlso f.btnResetSettings.Enabled))
                app.UI(Sub() keyUp.Invoke(f.txtPriority, {New KeyEventArgs(Keys.D0)}))
                Assert.Equal("65535", app.UI(Function() f.txtPriority.Text))
                app.UI(Sub() f.txtClusterName.Text = "NODE2")
                app.UI(Sub() f.RadioButtonSystemAccount.Checked = True)
                Assert.Equal(Color.Red, app.UI(Function() f.RadioButtonInteractiveUser.ForeColor))
                app.Click(f.btnResetSettings)
                Assert.Equal("65535|SRV1|False", app.UI(Function() f.txtPriority.Text & "|" & f.txtClusterName.Text & "|" & f.RadioButtonSystemAccount.Checked))

                app.UI(Sub() f.txtPriority.Text = "300")
                app.UI(Sub() f.txtClusterName.Text = " NODE2 ")
                app.Click(f.btnChangeSettings)
                Dim ini As String() = File.ReadAllLines(Sandbox.IniFile)
                Assert.Contains("Priority=300", ini)
                Assert.Contains("Name=NODE2", ini)
                Assert.Contains("UseLocalSystemAccount=0", ini)
                Assert.Equal("NODE2", app.UI(Function() f.txtClusterName.Text))
                Assert.True(app.UI(Function() f.txtPriority.ForeColor = Color.Black AndAlso Not f.btnChangeSettings.Enabled))
            End Using
        End Using
    End Sub
End Class
