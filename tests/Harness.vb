<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Test data in a temporary folder, with the stand-ins' settings pointing at it: a directory of
''' three stores (two on SRV1) and user mailboxes of each kind, their mailbox folders in the store,
''' an empty COM+ catalog, and no INI beside the exe.
''' </summary>
Friend Class Sandbox
    Implements IDisposable

    ''' <summary>
    ''' Also written out in Entry as "DC=example,DC=local", which must agree with it.
    ''' </summary>
    Public Const Domain As String = "example.local"
    ''' <summary>
    ''' A new GUID per instance keeps each test's folder apart.
    ''' </summary>
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "setup-test-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Shared by every instance, as are the process-wide environment variables set below, hence the
    ''' assembly's serial test runs.
    ''' </summary>
    Public Shared ReadOnly IniFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CentralUniSent.ini")
    ''' <summary>
    ''' Holds every entry added so far; Entry rewrites the whole directory file from it.
    ''' </summary>
    Private ReadOnly mLdif As New Text.StringBuilder

    Public Sub New()
        Directory.CreateDirectory(Root)
        ' With SRV1 as this computer, the tests expect the lists to leave out store 3 and Test
        ' Fiona on SRV2.
        Environment.SetEnvironmentVariable("COMPUTERNAME", "SRV1")
        Environment.SetEnvironmentVariable("USERDNSDOMAIN", Domain)
        Environment.SetEnvironmentVariable("ADS_DIRECTORY", Path.Combine(Root, "directory.ldif"))
        Environment.SetEnvironmentVariable("EXCHANGE_STORE", Path.Combine(Root, "store"))
        Environment.SetEnvironmentVariable("COMPLUS_CATALOG", Path.Combine(Root, "catalog.xml"))
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        ' Deleting a missing file is no error, and no INI survives from an earlier test.
        File.Delete(IniFile)
        AddStore(1, "SRV1", "First Storage Group", "Mailbox Store (SRV1)")
        AddStore(2, "SRV1", "Second Storage Group", "Sales Store (SRV1)")
        AddStore(3, "SRV2", "First Storage Group", "Mailbox Store (SRV2)")
        AddUser("Test Anna", "testanna", "SRV1", "CN=Mailbox Store (SRV1),CN=First Storage Group")
        AddUser("Test Boris", "testboris", "SRV1", "CN=Sales Store (SRV1),CN=Second Storage Group")
        AddUser("Carol Smith", "csmith", "SRV1", "CN=Mailbox Store (SRV1),CN=First Storage Group")
        ' Unlike the other Test users, Gina has an alias without "test"; she and Carol are the
        ' rows expected not bold.
        AddUser("Test Gina", "gina", "SRV1", "CN=Mailbox Store (SRV1),CN=First Storage Group")
        ' The mailbox list test expects this account's row to read Disabled.
        AddUser("Test Dora", "testdora", "SRV1", "CN=Mailbox Store (SRV1),CN=First Storage Group", "514")
        ' No homeMDB line is written, and the row shows "No HomeMDB".
        AddUser("Test Emil", "testemil", "SRV1", Nothing)
        AddUser("Test Fiona", "testfiona", "SRV2", "CN=Mailbox Store (SRV2),CN=First Storage Group")
    End Sub

    ''' <summary>
    ''' SystemMailbox(2) gives "SystemMailbox{00000002-AAAA-4000-8000-000000000000}"; an n above 9
    ''' would lengthen the first group.
    ''' </summary>
    Public Shared Function SystemMailbox(ByVal n As Integer) As String
        Return "SystemMailbox{0000000" & n & "-AAAA-4000-8000-000000000000}"
    End Function

    Public Function Folder(ByVal sAlias As String) As String
        Return Path.Combine(Root, "store", "exadmin", Domain, "mbx", sAlias)
    End Function

    ''' <summary>
    ''' Whether this file exists is what shows a store as checked.
    ''' </summary>
    Public Function RegItem(ByVal n As Integer) As String
        Return Path.Combine(Folder(SystemMailbox(n)), "StoreEvents", "GlobalEvents", "CentralUniSent.reg")
    End Function

    Public Sub AddStore(ByVal n As Integer, ByVal server As String, ByVal group As String, ByVal store As String)
        Entry("msExchSystemMailbox", SystemMailbox(n), SystemMailbox(n), server, "CN=" & store & ",CN=" & group, Nothing)
        ' Only the folders are made, so a new store starts unregistered; deleting them makes the
        ' program log that the mailbox does not exist.
        Directory.CreateDirectory(Path.GetDirectoryName(RegItem(n)))
    End Sub

    Public Sub AddUser(ByVal name As String, ByVal sAlias As String, ByVal server As String, ByVal store As String, Optional ByVal uac As String = "512")
        Entry("user", name, sAlias, server, store, uac)
        Directory.CreateDirectory(Folder(sAlias))
    End Sub

    ''' <summary>
    ''' One LDIF record per call, closed by the blank line after msExchMailboxGuid.
    ''' </summary>
    Private Sub Entry(ByVal objectClass As String, ByVal cn As String, ByVal sAlias As String, ByVal server As String, ByVal store As String, ByVal uac As String)
        mLdif.AppendLine("dn: CN=" & cn & ",DC=example,DC=local").AppendLine("objectClass: top").AppendLine("objectClass: " & objectClass)
        mLdif.AppendLine("cn: " & cn).AppendLine("mailNickName: " & sAlias).AppendLine("mail: " & sAlias & "@" & Domain)
        mLdif.AppendLine("msExchHomeServerName: /o=Example/ou=First Administrative Group/cn=Configuration/cn=Servers/cn=" & server)
        If store IsNot Nothing Then mLdif.AppendLine("homeMDB: " & store & ",CN=InformationStore,CN=" & server & ",CN=Servers,DC=example,DC=local")
        If uac IsNot Nothing Then mLdif.AppendLine("userAccountControl: " & uac)
        mLdif.AppendLine("msExchMailboxGuid: " & Guid.NewGuid().ToString()).AppendLine()
        ' Written to wherever ADS_DIRECTORY points, and replaced whole each time.
        File.WriteAllText(Environment.GetEnvironmentVariable("ADS_DIRECTORY"), mLdif.ToString())
    End Sub

    Public Sub Register(ByVal n As Integer)
        ' Writes only the content-class line with no priority line, so Priority fails on a file
        ' written here.
        File.WriteAllText(RegItem(n), "DAV:contentclass" & vbTab & "urn:content-class:storeeventreg" & vbLf)
    End Sub

    Public Function Priority(ByVal n As Integer) As String
        ' Returns the value after the tab on the one priority line; Single throws if there is none
        ' or more than one.
        Return (From line In File.ReadAllLines(RegItem(n)) Where line.StartsWith("http://schemas.microsoft.com/exchange/events/priority" & vbTab)
                Select line.Split(CChar(vbTab))(1)).Single()
    End Function

    Public Sub Mark(ByVal sAlias As String)
        File.WriteAllText(Path.Combine(Folder(sAlias), ".properties"), "Garnovo:CentralUniSent" & vbTab & "Enabled" & vbLf)
    End Sub

    Public Function IsMarked(ByVal sAlias As String) As Boolean
        Dim sFile As String = Path.Combine(Folder(sAlias), ".properties")
        ' A missing file counts as unmarked.
        Return File.Exists(sFile) AndAlso File.ReadAllText(sFile).Contains("Garnovo:CentralUniSent" & vbTab & "Enabled")
    End Function

    ''' <summary>Puts the COM+ application into the catalog, not running.</summary>
    Public Sub Install()
        ' The application is saved but not started; StartTests expect the program itself to set
        ' Running.
        Dim apps As COMAdmin.COMAdminCatalogCollection = New COMAdmin.COMAdminCatalogClass().GetCollection("Applications")
        apps.Populate()
        apps.Add().Value("Name") = strAppName
        apps.SaveChanges()
    End Sub

    ''' <summary>The application's catalog object, or Nothing where it isn't installed.</summary>
    Public Function App() As COMAdmin.COMAdminCatalogObject
        Dim apps As COMAdmin.COMAdminCatalogCollection = New COMAdmin.COMAdminCatalogClass().GetCollection("Applications")
        apps.Populate()
        ' The catalog is populated afresh on each call, so it sees the program's changes; the
        ' result is Nothing where no Name equals strAppName.
        Return Enumerable.Range(0, apps.Count).Select(Function(i) apps.Item(i)).FirstOrDefault(Function(a) CStr(a.Name) = strAppName)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The environment variables stay set until the next Sandbox overwrites them.
        Directory.Delete(Root, True)
        File.Delete(IniFile)
    End Sub
End Class

''' <summary>
''' The program started as its users start it, through My.Application on a thread of its own, once
''' its window's first activation has restored the settings and filled the lists.
''' </summary>
Friend Class Running
    Implements IDisposable

    Public ReadOnly Form As InstAllForm
    ''' <summary>
    ''' Empty arguments start the window the interactive way rather than with -b; the window and its
    ''' message loop belong to this thread.
    ''' </summary>
    Private ReadOnly mThread As New Thread(Sub() Call New WindowsApplication1.My.MyApplication().Run(New String() {}))

    Public Sub New()
        ' Windows Forms needs an STA thread, and the apartment can be set only before Start.
        mThread.SetApartmentState(ApartmentState.STA)
        ' A window that stops answering fails its test and doesn't keep the test run from ending.
        mThread.IsBackground = True
        mThread.Start()
        Form = WaitFor(Function() Application.OpenForms.OfType(Of InstAllForm)().FirstOrDefault())
        ' IsHandleCreated is tested first because BeginInvoke throws when there is no handle.
        WaitFor(Function() Form.IsHandleCreated AndAlso UI(Function() Form.blnNotFirstTime))
    End Sub

    ''' <summary>
    ''' Polls every 50 ms. A result is ready when it is not Nothing and not False, so the same loop
    ''' waits for a form or for a Boolean; otherwise it throws TimeoutException.
    ''' </summary>
    Public Shared Function WaitFor(Of T)(ByVal f As Func(Of T), Optional ByVal seconds As Integer = 30) As T
        Dim until As Date = Now.AddSeconds(seconds)
        Do
            ' Reset on each pass, so a pass that throws counts as not ready.
            Dim result As T = Nothing
            Try
                result = f()
            Catch ex As InvalidOperationException
                ' The open forms were changing on the program's thread; look again.
            End Try
            If result IsNot Nothing AndAlso Not result.Equals(False) Then Return result
            If Now > until Then Throw New TimeoutException("Waited in vain.")
            Thread.Sleep(50)
        Loop
    End Function

    ''' <summary>
    ''' Waits at most 30 seconds instead of using Invoke, so a hung window fails the test instead of
    ''' holding it.
    ''' </summary>
    Public Function UI(Of T)(ByVal f As Func(Of T)) As T
        Dim done As IAsyncResult = Form.BeginInvoke(f)
        If Not done.AsyncWaitHandle.WaitOne(TimeSpan.FromSeconds(30)) Then Throw New TimeoutException("The window does not answer.")
        Return DirectCast(Form.EndInvoke(done), T)
    End Function

    Public Sub UI(ByVal a As Action)
        ' Has no timeout. An action that opens a message box would not return here, which is what
        ' Answer is for.
        Form.Invoke(a)
    End Sub

    Public Sub Click(ByVal b As Object)
        ' Late-bound, so any object with a PerformClick method works.
        UI(Sub() b.PerformClick())
    End Sub

    ''' <summary>Checks or unchecks a row as a click on its box does.</summary>
    Public Sub Toggle(ByVal lv As ListView, ByVal row As Integer)
        ' The program's check handlers run and may refuse. A refusal that shows a message box must
        ' go through Answer, since this call waits until the action returns.
        UI(Sub() lv.Items(row).Checked = Not lv.Items(row).Checked)
    End Sub

    ''' <summary>Runs an action that shows a message box, answers it with OK, and returns its text.</summary>
    Public Function Answer(ByVal a As Action) As String
        Dim done As IAsyncResult = Form.BeginInvoke(a)
        ' Relies on the message box type name and private text field of the Windows Forms
        ' implementation in use.
        Dim box As Form = WaitFor(Function() Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.GetType().Name = "MessageBoxForm"))
        Dim text As String = CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
        ' The first button is the OK button; EndInvoke then waits for the action to finish after
        ' the box closes.
        box.Invoke(Sub() box.Controls.OfType(Of Button)().First().PerformClick())
        Form.EndInvoke(done)
        Return text
    End Function

    ''' <summary>The rows of a list, each as its columns' texts joined by "|".</summary>
    Public Function Rows(ByVal lv As ListView) As String()
        ' SubItems(0) is the item's own text, so the first column leads each string, as in "Test
        ' Anna|Enabled|...".
        Return UI(Function() (From item As ListViewItem In lv.Items
                              Select String.Join("|", From s As ListViewItem.ListViewSubItem In item.SubItems Select s.Text)).ToArray())
    End Function

    Public Function Checks(ByVal lv As ListView) As Boolean()
        Return UI(Function() (From item As ListViewItem In lv.Items Select item.Checked).ToArray())
    End Function

    Public Function Ended() As Boolean
        Return mThread.Join(TimeSpan.FromSeconds(15))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' BeginInvoke keeps a hung window from blocking the test; a thread still alive after the
        ' wait is a background thread and doesn't keep the run open.
        If mThread.IsAlive Then Form.BeginInvoke(New Action(AddressOf Form.Close))
        Ended()
    End Sub
End Class
