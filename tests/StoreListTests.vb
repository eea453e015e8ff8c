
''' <summary>
''' Checks the store list and its change button against the registration files. Only SRV1's two
''' stores appear, each row joining the upper-cased "server / group / store" path held in the
''' constants with the store's system mailbox name. A row is checked where its registration file
''' exists, the labels count checked and unchecked rows, and Refresh picks up a registration made
''' after start. With both system mailbox folders deleted, the error box holds two entries split by
''' a blank line, the second store's first, each naming the missing mailbox address; Clear empties
''' and hides the box. Toggling row 1 twice and row 0 once leaves two marked to change. Without the
''' application installed, a message box refuses a check and nothing is marked. Change deletes the
''' registration of the unchecked store and writes one with the INI's priority 300 for the checked
''' store. Unchecking a store whose file was already deleted by hand gives no error and leaves no
''' store checked.
''' </summary>
Public Class StoreListTests
    Private Const Store1 As String = "SRV1 / FIRST STORAGE GROUP / MAILBOX STORE (SRV1)"
    Private Const Store2 As String = "SRV1 / SECOND STORAGE GROUP / SALES STORE (SRV1)"

    <Fact>
    Public Sub StoreList_ShowsThisServersStoresCheckedWhereRegistered()
        Using data As New Sandbox()
            data.Install()
            data.Register(1)
            Using app As New Running()
                Dim f As InstAllForm = app.Form
                Assert.Equal({Store1 & "|" & Sandbox.SystemMailbox(1), Store2 & "|" & Sandbox.SystemMailbox(2)}, app.Rows(f.ListView1))
                Assert.Equal({True, False}, app.Checks(f.ListView1))
                Assert.Equal("Checked: 1", app.UI(Function() f.lblCheckedStores.Text))
                Assert.Equal("Unchecked: 1", app.UI(Function() f.lblUncheckedStores.Text))
                data.Register(2)
                app.Click(f.btnRefreshStores)
                Assert.Equal("Checked: 2", app.UI(Function() f.lblCheckedStores.Text))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub StoreList_LogsAStoreErrorAtTheTopOfTheErrorBox_AndClearErrorsEmptiesIt()
        Using data As New Sandbox()
            data.Install()
            Directory.Delete(data.Folder(Sandbox.SystemMailbox(1)), True)
            Directory.Delete(data.Folder(Sandbox.SystemMailbox(2)), True)
            Using app As New Running()
                Dim f As InstAllForm = app.Form
                Dim log As String() = app.UI(Function() f.txtErr.Text).Split({vbCrLf & vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
                Assert.Equal(2, log.Length)
                Assert.Matches("^\[.*\] CheckRegItemExists .* - ERROR: .*/" & Text.RegularExpressions.Regex.Escape(Sandbox.SystemMailbox(2)) & "@example.local does not exist", log(0))
                Assert.True(app.UI(Function() f.txtErr.Visible AndAlso f.btnClearErrLog.Visible))
                app.Click(f.btnClearErrLog)
                Assert.Equal("", app.UI(Function() f.txtErr.Text))
                Assert.False(app.UI(Function() f.txtErr.Visible OrElse f.btnClearErrLog.Visible))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub CheckingAStoreByHand_MarksItRedOnce_AndIsRefusedWhileNotInstalled()
        Using data As New Sandbox()
            data.Install()
            Using app As New Running()
                Dim f As InstAllForm = app.Form
                app.Toggle(f.ListView1, 1)
                app.Toggle(f.ListView1, 1)
                app.Toggle(f.ListView1, 0)
                Assert.Equal("Marked to change: 2", app.UI(Function() f.lblMarkedToChangeStores.Text))
                Assert.True(app.UI(Function() f.ListView1.Items(0).Checked AndAlso f.ListView1.Items(0).ForeColor = Color.Red AndAlso f.btnChangeStores.Enabled))
            End Using
        End Using
        Using data As New Sandbox()
            Using app As New Running()
                Dim f As InstAllForm = app.Form
                Assert.Equal("You cannot check it while COM+ application is not installed.", app.Answer(Sub() f.ListView1.Items(1).Checked = True))
                Assert.False(app.UI(Function() f.ListView1.Items(1).Checked))
                Assert.Equal("Marked to change: 0", app.UI(Function() f.lblMarkedToChangeStores.Text))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ChangeOnStores_RegistersCheckedAndUnregistersUncheckedStores()
        Using data As New Sandbox()
            data.Install()
            data.Register(1)
            File.WriteAllText(Sandbox.IniFile, "[CentralUniSent EventSink]" & vbLf & "Priority=300" & vbLf)
            Using app As New Running()
                Dim f As InstAllForm = app.Form
                app.Toggle(f.ListView1, 0)
                app.Toggle(f.ListView1, 1)
                app.Click(f.btnChangeStores)
                Assert.False(File.Exists(data.RegItem(1)))
                Assert.Equal("300", data.Priority(2))
                Assert.Equal({False, True}, app.Checks(f.ListView1))
                ' A registration already gone is no error.
                File.Delete(data.RegItem(2))
                app.Toggle(f.ListView1, 1)
                app.Click(f.btnChangeStores)
                Assert.Equal("", app.UI(Function() f.txtErr.Text))
                Assert.Equal("Checked: 0", app.UI(Function() f.lblCheckedStores.Text))
            End Using
        End Using
    End Sub
End Class
