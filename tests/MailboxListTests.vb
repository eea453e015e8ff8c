
''' <summary>
''' Tests of the mailbox list (ListView2) on the setup form. Each test builds a Sandbox, installs
''' the COM+ application, registers stores and marks mailboxes in it as needed, and then opens the
''' form through Running. It then reads rows, fonts, checks and labels through app helpers on the UI
''' thread, or drives checks and the change button and reads the marks back from the sandbox.
''' Expected rows are listed in display-name order.
''' </summary>
Public Class MailboxListTests
    <Fact>
    Public Sub MailboxList_ShowsThisServersMailboxesWithStatusBoldAndMarks()
        Using data As New Sandbox()
            data.Install()
            data.Register(1)
            data.Mark("testanna")
            data.Mark("csmith")
            Using app As New Running()
                Dim f As InstAllForm = app.Form
                Dim store1 As String = "SRV1 / FIRST STORAGE GROUP / MAILBOX STORE (SRV1)"
                ' Each row is its columns joined by '|': name, status, address, alias, a note such
                ' as Disabled or No HomeMDB, and the store path. A mailbox without a home store
                ' shows "SRV1 /  / ", with the group and the store empty.
                Assert.Equal({"Carol Smith|Can't enable|csmith@example.local|csmith||" & store1,
                              "Test Anna|Enabled|testanna@example.local|testanna||" & store1,
                              "Test Boris|Can't enable|testboris@example.local|testboris||SRV1 / SECOND STORAGE GROUP / SALES STORE (SRV1)",
                              "Test Dora|Disabled|testdora@example.local|testdora|Disabled|" & store1,
                              "Test Emil|Can't enable|testemil@example.local|testemil|No HomeMDB|SRV1 /  / ",
                              "Test Gina|Can't enable|gina@example.local|gina||" & store1}, app.Rows(f.ListView2))
                ' In this DEMO build, bold marks the rows a user may check by hand. Here Carol
                ' Smith and Gina, the first and last of the six rows, are plain.
                Assert.Equal({False, True, True, True, True, False}, app.UI(Function() (From item As ListViewItem In f.ListView2.Items Select item.Font.Bold).ToArray()))
                ' Only the two marked mailboxes, testanna and csmith, start checked, which gives
                ' Checked: 2 and Unchecked: 4 below.
                Assert.Equal({True, True, False, False, False, False}, app.Checks(f.ListView2))
                ' Enabled counts only the one row whose status is Enabled. The other five count as
                ' disabled, whether they read Disabled or Can't enable.
                Assert.Equal("Checked: 2|Unchecked: 4|Enabled: 1|Disabled: 5",
                             app.UI(Function() String.Join("|", f.lblCheckedMbx.Text, f.lblUncheckedMbx.Text, f.lblEnabledMbx.Text, f.lblDisabledMbx.Text)))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub CheckingAMailboxByHand_IsRefusedForPlainRowsAndUncheckedStores_ElseMarked()
        Using data As New Sandbox()
            data.Install()
            data.Register(1)
            data.Mark("testanna")
            Using app As New Running()
                Dim f As InstAllForm = app.Form
                ' app.Answer returns the text of the message box raised by the action. Row 5
                ' (Gina) is plain, so the DEMO refusal appears.
                Assert.Equal("DEMO version allows you to check the bolded items only.", app.Answer(Sub() f.ListView2.Items(5).Checked = True))
                ' Row 2 (Test Boris) is bold, but only the first store was registered, so the
                ' unchecked sales store blocks the check.
                Assert.Equal("You cannot enable Sent items moving while Mailbox store 'SRV1 / SECOND STORAGE GROUP / SALES STORE (SRV1)' is unchecked.",
                             app.Answer(Sub() f.ListView2.Items(2).Checked = True))
                ' Both refused checks are rolled back rather than left set.
                Assert.False(app.UI(Function() f.ListView2.Items(5).Checked OrElse f.ListView2.Items(2).Checked))
                ' Row 3 (Dora) goes from unchecked to checked and row 1 (Anna) from checked to
                ' unchecked, so two rows are marked to change.
                app.Toggle(f.ListView2, 3)
                app.Toggle(f.ListView2, 1)
                Assert.Equal("Marked to change: 2", app.UI(Function() f.lblMarkedToChangeMbx.Text))
                ' A changed row turns red and enables the change button. Within the row, subitem 4
                ' turns red, while subitem 5, the store path, keeps its colour.
                Assert.True(app.UI(Function() f.ListView2.Items(3).Checked AndAlso f.ListView2.Items(3).ForeColor = Color.Red AndAlso f.btnChangeMbx.Enabled))
                Assert.Equal(Color.Red, app.UI(Function() f.ListView2.Items(3).SubItems(4).ForeColor))
                Assert.NotEqual(Color.Red, app.UI(Function() f.ListView2.Items(3).SubItems(5).ForeColor))
            End Using
        End Using
        ' In a fresh sandbox with nothing installed, every check is refused because the COM+
        ' application is missing.
        Using data As New Sandbox()
            Using app As New Running()
                Dim f As InstAllForm = app.Form
                Assert.Equal("You cannot check it while COM+ application is not installed.", app.Answer(Sub() f.ListView2.Items(1).Checked = True))
                Assert.False(app.UI(Function() f.ListView2.Items(1).Checked))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ChangeOnMailboxes_SetsAndRemovesTheMarks()
        Using data As New Sandbox()
            data.Install()
            data.Register(1)
            ' Registering both stores lets Boris, on the second store, be enabled.
            data.Register(2)
            data.Mark("testanna")
            Using app As New Running()
                Dim f As InstAllForm = app.Form
                app.Toggle(f.ListView2, 1)
                app.Toggle(f.ListView2, 2)
                ' The change removes Anna's mark, sets Boris's mark, and rewrites both status
                ' columns.
                app.Click(f.btnChangeMbx)
                Assert.False(data.IsMarked("testanna"))
                Assert.True(data.IsMarked("testboris"))
                Assert.Equal({"Disabled", "Enabled"}, app.UI(Function() {f.ListView2.Items(1).SubItems(1).Text, f.ListView2.Items(2).SubItems(1).Text}))
                ' A mark already gone is no error.
                File.Delete(Path.Combine(data.Folder("testboris"), ".properties"))
                ' Boris's mark is now gone on disk while the list still shows him Enabled.
                ' Unchecking him again must remove a mark that no longer exists.
                app.Toggle(f.ListView2, 2)
                app.Click(f.btnChangeMbx)
                ' txtErr stays empty and the count drops to 0, since Anna was already disabled.
                Assert.Equal("", app.UI(Function() f.txtErr.Text))
                Assert.Equal("Enabled: 0", app.UI(Function() f.lblEnabledMbx.Text))
            End Using
        End Using
    End Sub
End Class
