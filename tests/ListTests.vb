
''' <summary>
''' Drives the check-all buttons of both lists and the column sort of the mailbox list through a
''' running window. With the application installed, store 1 registered and Anna marked, the store
''' button reads "Uncheck All" while every store is checked and "Check All" once they are all
''' unchecked. Checking all again leaves the second store, which has no registration, red, with two
''' marked to change and its change button enabled. On the mailbox list, check all ends with only
''' rows 1 and 3, Anna and Dora in name order, checked, and the button reads "Uncheck All" again.
''' The sort test calls the protected OnColumnClick by reflection for the mail column: the addresses
''' sort csmith, gina, then the test aliases, that column's header image becomes 1 and every other
''' one -1, and a second click reverses the rows and sets the image to 0.
''' </summary>
Public Class ListTests
    <Fact>
    Public Sub CheckAllAndUncheckAll_ToggleEveryEligibleRowAndRecount()
        Using data As New Sandbox()
            data.Install()
            data.Register(1)
            data.Mark("testanna")
            Using app As New Running()
                Dim f As InstAllForm = app.Form
                Assert.Equal("Uncheck All", app.UI(Function() f.btnUncheckStores.Text))
                app.Click(f.btnUncheckStores)
                Assert.Equal({False, False}, app.Checks(f.ListView1))
                Assert.Equal("Check All", app.UI(Function() f.btnUncheckStores.Text))
                app.Click(f.btnUncheckStores)
                Assert.Equal({True, True}, app.Checks(f.ListView1))
                Assert.Equal("Marked to change: 2", app.UI(Function() f.lblMarkedToChangeStores.Text))
                Assert.True(app.UI(Function() f.ListView1.Items(1).ForeColor = Color.Red AndAlso f.btnChangeStores.Enabled))

                app.Click(f.btnUncheckMbx)
                Assert.Equal({False, False, False, False, False, False}, app.Checks(f.ListView2))
                Assert.Equal("Check All", app.UI(Function() f.btnUncheckMbx.Text))
                app.Click(f.btnUncheckMbx)
                ' Plain rows and rows that can't be enabled are left alone.
                Assert.Equal({False, True, False, True, False, False}, app.Checks(f.ListView2))
                Assert.Equal("Marked to change: 2", app.UI(Function() f.lblMarkedToChangeMbx.Text))
                Assert.Equal("Uncheck All", app.UI(Function() f.btnUncheckMbx.Text))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ColumnHeaderClick_SortsByThatColumnThenReverses()
        Using data As New Sandbox()
            Using app As New Running()
                Dim f As InstAllForm = app.Form
                Dim click As MethodInfo = GetType(ListView).GetMethod("OnColumnClick", BindingFlags.NonPublic Or BindingFlags.Instance)
                Dim names As Func(Of String()) = Function() app.Rows(f.ListView2).Select(Function(r) r.Split("|"c)(0)).ToArray()
                Dim arrows As Func(Of Integer()) = Function() app.UI(Function() (From c As ColumnHeader In f.ListView2.Columns Select c.ImageIndex).ToArray())
                Dim byMail As String() = {"Carol Smith", "Test Gina", "Test Anna", "Test Boris", "Test Dora", "Test Emil"}
                app.UI(Sub() click.Invoke(f.ListView2, {New ColumnClickEventArgs(2)}))
                Assert.Equal(byMail, names())
                Assert.Equal({-1, -1, 1, -1, -1, -1}, arrows())
                app.UI(Sub() click.Invoke(f.ListView2, {New ColumnClickEventArgs(2)}))
                Assert.Equal(byMail.Reverse(), names())
                Assert.Equal({-1, -1, 0, -1, -1, -1}, arrows())
            End Using
        End Using
    End Sub
End Class
