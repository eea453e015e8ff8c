' A Windows Forms window that installs or removes a COM+ event-sink application and then manages
' its Exchange store event registrations. One list shows this server's mailbox stores (through
' their system mailboxes) and the other shows the user mailboxes homed here. Active Directory is
' queried through ADSI over ADODB (cnn), and store items are read, created and deleted through the
' ExOLEDB provider at URLs built from FolderURL. The btnInstall caption also serves as state:
' "Install" means the COM+ application is absent and checking is refused, while "Uninstall" means
' it is present. Rows the user toggles turn red and are counted, the Change buttons write only red
' rows to the store, and RefreshLists then rebuilds the lists. Long operations are bracketed by
' StartAction and EndAction, and blnInteractive keeps the ItemCheck handlers from reacting to
' checks set by code.
Imports ActiveDs

Public Class InstAllForm
    ''' <summary>
    ''' Sorters for the store list (ListView1) and the mailbox list (ListView2); the constructor
    ''' replaces both instances and attaches them as each list's ListViewItemSorter.
    ''' </summary>
    Dim lvwColumnSorter1 As New ListViewColumnSorter
    Dim lvwColumnSorter2 As New ListViewColumnSorter()
    Dim intLastSelectedItemIndex1 As Integer = -1
    Dim intLastSelectedItemIndex2 As Integer = -1
    ''' <summary>
    ''' cnn is opened at load with the ADSI provider and serves every directory query; cnn1 only
    ''' gets the ExOLEDB provider here and is opened per URL by CheckItemExists, which closes it
    ''' again.
    ''' </summary>
    Public cnn As New ADODB.Connection
    Public cnn1 As New ADODB.Connection
    ''' <summary>
    ''' Separator between server, storage group and store names. The joined string is both a store
    ''' row's text in ListView1 and column 5 of each mailbox row, and GetUsersWithMailboxes matches
    ''' the two by exact string equality.
    ''' </summary>
    Public Const strDlm As String = " / "
    ''' <summary>
    ''' Set from the command line at load; when true, the form closes itself right after the first
    ''' refresh.
    ''' </summary>
    Public blnBatchMode As Boolean
    ''' <summary>
    ''' FolderURL is the HTTPS root under /exadmin for this domain's mailboxes, and appending "/"
    ''' plus an address or name gives a mailbox URL. FolderURL1 is the plain HTTP "/exchange" root,
    ''' which the register methods try when FolderURL fails.
    ''' </summary>
    Public FolderURL As String
    Public FolderURL1 As String
    Public FolderPath As String
    Public ComputerName As String
    Public msg As String
    Public strSearchRoot As String
    ''' <summary>
    ''' Set on the first Activated event so that start-up runs once; HandleAction ignores combo
    ''' changes until it is set.
    ''' </summary>
    Public blnNotFirstTime As Boolean
    ''' <summary>
    ''' When true, mailboxes homed on ClusterName count as local too; RefreshLists fills ClusterName
    ''' through GetClusterName in that case.
    ''' </summary>
    Public blnIsClusterNode As Boolean
    Public ClusterName As String
    Public DomainDNSName As String
    ''' <summary>
    ''' False while code fills or checks list rows, so the ItemCheck handlers react only to clicks
    ''' by the user.
    ''' </summary>
    Private blnInteractive As Boolean

    ''' <summary>
    ''' The content class and property names that CreateRegistrationItem writes on each event
    ''' registration item; the content class marks the item as a store event registration.
    ''' </summary>
    Const PROP_CONTENTCLASS = "urn:content-class:storeeventreg"
    Const PROP_EVENTMETHOD = "http://schemas.microsoft.com/exchange/events/EventMethod"
    Const PROP_SINKCLASS = "http://schemas.microsoft.com/exchange/events/SinkClass"
    Const PROP_PRIORITY = "http://schemas.microsoft.com/exchange/events/priority"
    Const PROP_MATCHSCOPE = "http://schemas.microsoft.com/exchange/events/MatchScope"
    Const PROP_CRITERIA = "http://schemas.microsoft.com/exchange/events/criteria"
    Const PROP_ENABLED = "http://schemas.microsoft.com/exchange/events/enabled"


    ''' <summary>
    ''' Attaches a fresh column sorter to each list once the designer controls exist; the instances
    ''' from the field initialisers are replaced here.
    ''' </summary>
    Sub New()
        InitializeComponent()
        'The ListView result sorters
        'Create an instance of a ListView column sorter and assign it 
        'to the ListView control.
        lvwColumnSorter1 = New ListViewColumnSorter
        Me.ListView1.ListViewItemSorter = lvwColumnSorter1
        lvwColumnSorter2 = New ListViewColumnSorter
        Me.ListView2.ListViewItemSorter = lvwColumnSorter2
    End Sub


    ''' <summary>
    ''' Gathers the host and domain names, builds the store URLs, finds a global catalog and opens
    ''' the directory connection. Because of On Error Resume Next, a failing step just leaves its
    ''' field at its earlier value; for example, strSearchRoot stays empty.
    ''' </summary>
    Private Sub InstAllForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim objSysInfo As New ActiveDs.ADSystemInfo
        Dim WinNTSys As New ActiveDs.WinNTSystemInfo
        Dim domain As DirectoryServices.DirectoryEntry, s As String
        On Error Resume Next

        blnBatchMode = False
        ' Batch mode is on when the raw command line starts with "-b" or "/b"; the length test
        ' skips empty and one-character command lines.
        If Command().Length > 1 Then
            If Command().StartsWith("-b") Or Command().StartsWith("/b") Then blnBatchMode = True
        End If
        s = "CentralUniSent setup"
        s = s + " (DEMO)"
        If blnBatchMode Then s = s + " - batch mode"
        Me.Text = s

        ' The fully qualified name is the short name plus the DNS domain: "SRV1" and
        ' "corp.example" give "SRV1.corp.example", which becomes the host in both folder URLs.
        ShortComputerName = WinNTSys.ComputerName
        DomainDNSName = objSysInfo.DomainDNSName
        ComputerName = ShortComputerName & "." & DomainDNSName
        blnIsClusterNode = False
        ClusterName = ""
        FolderURL = "https://" & ComputerName & "/exadmin/" & DomainDNSName & "/mbx"
        FolderURL1 = "http://" & ComputerName & "/exchange"
        FolderPath = ""

        WinNTSys = Nothing
        objSysInfo = Nothing

        domain = New DirectoryServices.DirectoryEntry("GC://RootDSE")
        If Not (domain Is Nothing) Then
            s = domain.Properties("dnshostname").Value.ToString()
            strSearchRoot = "GC://" & s
            domain = Nothing
        End If

        ' The ADSI provider lets GetUsersWithMailboxes and GetClusterName run SQL-style LDAP
        ' queries through ADODB.Command objects on this connection.
        With cnn
            .Provider = "adsDSOobject"
            .Open("Active Directory Provider")
        End With
        cnn1.Provider = "ExOLEDB.DataSource"
    End Sub
    ''' <summary>
    ''' Runs the start-up sequence on the first activation only. The flag is set before
    ''' RestoreSettings runs, so HandleAction is already active during it; in batch mode the form is
    ''' closed right after the first RefreshLists.
    ''' </summary>
    Private Sub InstAllForm_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        If Not blnNotFirstTime Then
            StartAction()
            blnNotFirstTime = True
            Me.Refresh()
            RestoreSettings()
            RefreshLists()
            If blnBatchMode Then
                btnExit_Click(Nothing, EventArgs.Empty)
            End If
            ' EndAction still runs after the close request and puts the controls back into their
            ' enabled state.
            EndAction()
        End If
    End Sub

    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Empties and hides the error log; other methods call it directly with Nothing arguments to
    ''' reset the log before an action.
    ''' </summary>
    Private Sub btnClearErrLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClearErrLog.Click
        btnClearErrLog.Visible = False
        txtErr.Text = ""
        txtErr.Visible = False
    End Sub

    ''' <summary>
    ''' Rebuilds one or both lists from a directory search for mailbox-enabled objects homed on this
    ''' server or cluster. sMode "stores" fills only ListView1, "mbx" fills only ListView2, and
    ''' "both" fills both. Aliases starting "SystemMailbox{" give store rows and all other mailboxes
    ''' give mailbox rows. While the COM+ application is installed, each row's check box is read
    ''' back from the store, and the counters and Check All buttons are recomputed.
    ''' </summary>
    Sub GetUsersWithMailboxes(Optional ByVal sMode As String = "both")
        Dim oCmd As ADODB.Command
        Dim nCol As Long
        Dim oItem As ListViewItem

        ' Errors are skipped row by row; a failing per-row lookup leaves strRes at "0", so that
        ' row shows as unchecked.
        On Error Resume Next

        Dim UserAccountControl As Integer, i As Integer
        Dim CheckedMbxCount As Long = 0, CheckedStoresCount As Long = 0, DisabledMbxCount As Long = 0, EnabledMbxCount As Long = 0
        Dim UncheckedMbxCount As Long = 0, UncheckedStoresCount As Long = 0
        Dim lvwItemBackColor1 As Color

        ' The list being refreshed is greyed, disabled and emptied while it is rebuilt; its back
        ' colour is saved and restored at the end.
        If sMode = "both" Or sMode = "stores" Then
            lvwItemBackColor1 = ListView1.BackColor
            ListView1.BackColor = Me.BackColor
            ListView1.Enabled = False
            ListView1.Items.Clear()
            ListView1.Refresh()
            CheckedStoresCount = 0
            UncheckedStoresCount = 0
            lblCheckedStores.Text = "Checked: 0"
            lblUncheckedStores.Text = "Unchecked: 0"
            btnChangeStores.Enabled = False
            ' For a one-list refresh, the other list's counts are read back from its labels so
            ' that the label update at the end keeps them. "Checked: " has 9 characters and
            ' "Unchecked: " has 11, so Mid from 10 and from 12 gives the number: "Checked: 7"
            ' yields 7.
            If sMode <> "both" Then
                CheckedMbxCount = CLng(Mid(lblCheckedMbx.Text, 10))
                UncheckedMbxCount = CLng(Mid(lblUncheckedMbx.Text, 12))
            End If
        End If
        Dim lvwItemBackColor2 As Color
        If sMode = "both" Or sMode = "mbx" Then
            lvwItemBackColor2 = ListView2.BackColor
            ListView2.BackColor = Me.BackColor
            ListView2.Enabled = False
            ListView2.Items.Clear()
            ListView2.Refresh()
            CheckedMbxCount = 0
            UncheckedMbxCount = 0
            EnabledMbxCount = 0
            DisabledMbxCount = 0
            lblCheckedMbx.Text = "Checked: 0"
            lblUncheckedMbx.Text = "Unchecked: 0"
            lblEnabledMbx.Text = "Enabled: 0"
            lblDisabledMbx.Text = "Disabled: 0"
            btnChangeMbx.Enabled = False
            If sMode <> "both" Then
                ' The same read-back for the store counters when only the mailboxes are refreshed.
                CheckedStoresCount = CLng(Mid(lblCheckedStores.Text, 10))
                UncheckedStoresCount = CLng(Mid(lblUncheckedStores.Text, 12))
            End If
        End If
        ' Check boxes are shown only while the COM+ application is installed (caption
        ' "Uninstall").
        ListView1.CheckBoxes = (btnInstall.Text <> "Install")
        ListView2.CheckBoxes = ListView1.CheckBoxes

        Dim rs As ADODB.Recordset
        Dim sImageKey As String, strRes As String, State As String, sStatus As String, sToolTip As String
        Dim HomeServerName As String, DisplayName As String, EmailAddr As String, [Alias] As String
        Dim HomeMDB As String, StoreName As String, sSQL As String
        Dim StorageGroupName As String, strTmp As String
        Dim nItem As Integer
        Dim lvItem As ListViewItem

        ' Selects objects that have any mailbox GUID and are users or system mailboxes, sorted by
        ' cn; homeMDB and msExchHomeServerName decide where each row goes.
        sSQL = "SELECT adspath, cn, displayname, msExchHomeServerName,mailNickName,mail,homeMDB,userAccountControl " & _
            "FROM '" & strSearchRoot & _
            "' WHERE MsExchMailboxGuid='*' AND (objectclass='user' OR objectclass='msExchSystemMailbox') ORDER BY cn"

        oCmd = CreateObject("ADODB.Command")
        With oCmd
            .ActiveConnection = cnn
            .CommandText = sSQL
            ' Subtree scope over the global catalog, paged at 100 rows, capped at 30000 rows and a
            ' 120-second time limit; referrals to subordinate and external partitions are chased.
            .Properties("searchscope").Value = ActiveDs.ADS_SCOPEENUM.ADS_SCOPE_SUBTREE
            .Properties("cache results").Value = True
            .Properties("Chase Referrals").Value = ActiveDs.ADS_CHASE_REFERRALS_ENUM.ADS_CHASE_REFERRALS_EXTERNAL _
                Or ActiveDs.ADS_CHASE_REFERRALS_ENUM.ADS_CHASE_REFERRALS_SUBORDINATE
            .Properties("Page Size").Value = 100
            .Properties("Size Limit").Value = 30000
            .Properties("Timeout").Value = 120
        End With
        rs = oCmd.Execute()
        ToolStripProgressBar1.Value = 0
        ' A failed search leaves rs Nothing, which Resume Next would carry into a loop without end.
        If Not rs Is Nothing AndAlso Not rs.EOF Then
            ToolStripProgressBar1.Minimum = 0
            ' The progress bar advances one step per returned record.
            ToolStripProgressBar1.Maximum = rs.RecordCount

            Do While Not rs.EOF
                ToolStripProgressBar1.Value += 1
                strRes = "0"
                HomeServerName = ""
                ' msExchHomeServerName is a server DN such as ".../CN=SERVERS/CN=SRV1". After
                ' upper-casing, the text after the last "CN=" is the short server name, here
                ' "SRV1"; a value that has no "CN=", or ends in one, is compared as it stands.
                If Not IsDBNull(rs.Fields("msExchHomeServerName")) Then HomeServerName = _
                        UCase(rs.Fields("msExchHomeServerName").Value.ToString())
                i = InStrRev(HomeServerName, "CN=")
                If i > 0 And i + 3 <= Len(HomeServerName) Then
                    HomeServerName = Mid(HomeServerName, i + 3)
                End If
                ' Only mailboxes homed on this computer, or on the cluster name when this is a
                ' cluster node, are listed; the comparison ignores case.
                If StrComp(HomeServerName, ShortComputerName, CompareMethod.Text) = 0 _
                        Or (blnIsClusterNode And StrComp(HomeServerName, ClusterName, CompareMethod.Text) = 0) Then
                    [Alias] = ""
                    If Not IsDBNull(rs.Fields("mailNickName")) Then [Alias] = _
                            rs.Fields("mailNickName").Value.ToString()
                    DisplayName = ""
                    If Not IsDBNull(rs.Fields("cn")) Then DisplayName = _
                            rs.Fields("cn").Value.ToString()
                    EmailAddr = ""
                    If Not IsDBNull(rs.Fields("mail")) Then EmailAddr = _
                        rs.Fields("mail").Value.ToString()

                    HomeMDB = ""
                    StorageGroupName = ""
                    StoreName = ""
                    If Not IsDBNull(rs.Fields("homeMDB")) Then
                        ' homeMDB is the store DN. Its first component is the store and its second
                        ' the storage group. Example: "CN=MAILBOX STORE (SRV1),CN=FIRST STORAGE
                        ' GROUP,CN=INFORMATIONSTORE,..." gives StoreName "MAILBOX STORE (SRV1)" and
                        ' StorageGroupName "FIRST STORAGE GROUP". Without a ",CN=" after the first
                        ' character, both stay empty.
                        HomeMDB = Trim(UCase(rs.Fields("homeMDB").Value.ToString())) ' DN of the mailbox store
                        i = InStr(1, HomeMDB, ",CN=", CompareMethod.Text)
                        If i > 1 Then
                            StoreName = Trim(Mid(HomeMDB, 1, i - 1))
                            If StrComp(Mid(StoreName, 1, 3), "CN=", CompareMethod.Text) = 0 Then StoreName = Trim(Mid(StoreName, 4))
                            StorageGroupName = Trim(Mid(HomeMDB, i + 4))
                            i = InStr(1, StorageGroupName, ",", CompareMethod.Text)
                            If i > 1 Then
                                StorageGroupName = Trim(Mid(StorageGroupName, 1, i - 1))
                            End If
                        End If
                    End If
                    UserAccountControl = &H10200      'NORMAL_ACCOUNT | DONT_EXPIRE_PASSWD
                    ' A missing userAccountControl keeps the default above, which lacks the
                    ' disabled bit, so such an account is treated as active.
                    If Not IsDBNull(rs.Fields("userAccountControl").Value) Then UserAccountControl = CInt(rs.Fields("userAccountControl").Value)
                    strTmp = "SystemMailbox{"
                    ' A case-insensitive "SystemMailbox{" prefix on the alias marks a store's
                    ' system mailbox; these rows go to the store list and every other mailbox goes
                    ' to the mailbox list.
                    If StrComp(Mid([Alias], 1, Len(strTmp)), strTmp, CompareMethod.Text) = 0 Then
                        If sMode = "both" Or sMode = "stores" Then
                            ' A store row needs a homeMDB; its check state is looked up only when
                            ' it also has an e-mail address and the COM+ application is installed.
                            If HomeMDB <> "" Then
                                If EmailAddr <> "" Then
                                    If btnInstall.Text <> "Install" Then
                                        If objComObject Is Nothing Then
                                            ' The lookup goes through objComObject when
                                            ' RefreshLists created it, and otherwise through the
                                            ' form's own CheckRegItemExists. A result of "1" makes
                                            ' the row checked.
                                            strRes = CheckRegItemExists(FolderURL & "/" & EmailAddr, "StoreEvents/GlobalEvents", "CentralUniSent.reg")
                                        Else
                                            strRes = CStr(objComObject.CheckRegItemExists(FolderURL & "/" & EmailAddr, "StoreEvents/GlobalEvents", "CentralUniSent.reg"))
                                        End If
                                        ' Results of two characters or fewer ("0", "1", "-1") are
                                        ' status codes; anything longer is an error text and is
                                        ' put at the top of the log.
                                        If Len(strRes) > 2 Then
                                            txtErr.Text = strRes & vbCrLf & vbCrLf & txtErr.Text
                                        End If
                                    End If
                                End If
                                ' The row text is "SERVER / GROUP / STORE", for example "SRV1 /
                                ' FIRST STORAGE GROUP / MAILBOX STORE (SRV1)". It is built exactly
                                ' like the mailbox rows' column 5, so the two can be matched
                                ' later.
                                strTmp = HomeServerName & strDlm & StorageGroupName & strDlm & StoreName
                                oItem = ListView1.Items.Add(strTmp)
                                If btnInstall.Text <> "Install" Then
                                    ' A row is checked only when the lookup returned exactly "1";
                                    ' the counters are kept only while the application is
                                    ' installed.
                                    oItem.Checked = (strRes = "1")
                                    If oItem.Checked Then
                                        CheckedStoresCount += 1
                                    Else
                                        UncheckedStoresCount += 1
                                    End If
                                End If
                                oItem.SubItems.Add(DisplayName)
                                oItem.ToolTipText = strTmp
                                oItem = Nothing
                            End If
                        End If
                    ElseIf sMode = "both" Or sMode = "mbx" Then
                        State = "NONE"
                        ' Bit &H2 of userAccountControl is the account-disabled flag. Disabled
                        ' accounts and mailboxes without a store are listed with that state and
                        ' are never looked up.
                        If UserAccountControl And &H2 Then
                            State = "Disabled"
                        ElseIf HomeMDB = "" Then
                            State = "No HomeMDB"
                        Else
                            State = ""
                            If EmailAddr <> "" Then
                                If btnInstall.Text <> "Install" Then
                                    If objComObject Is Nothing Then
                                        ' Looks up this mailbox's mark; "1" makes the row start
                                        ' checked.
                                        strRes = CheckMarkExists(FolderURL & "/" & EmailAddr)
                                    Else
                                        strRes = CStr(objComObject.CheckMarkExists(FolderURL & "/" & EmailAddr))
                                    End If
                                    If Len(strRes) > 2 Then
                                        txtErr.Text = strRes & vbCrLf & vbCrLf & txtErr.Text
                                    End If
                                End If
                            End If
                        End If
                        If State <> "NONE" Then
                            strTmp = HomeServerName & strDlm & StorageGroupName & strDlm & StoreName
                            ' The mailbox columns are display name, status (filled in below),
                            ' e-mail, alias, state and the store key.
                            oItem = ListView2.Items.Add(DisplayName)
                            If btnInstall.Text <> "Install" Then
                                oItem.Checked = (strRes = "1")
                                If oItem.Checked Then
                                    CheckedMbxCount += 1
                                Else
                                    UncheckedMbxCount += 1
                                End If
                            End If
                            oItem.SubItems.Add("")
                            oItem.SubItems.Add(EmailAddr)
                            oItem.SubItems.Add([Alias])
                            oItem.SubItems.Add(State)
                            oItem.SubItems.Add(strTmp)
                            ' Rows whose display name and alias both contain "TEST" (in any case)
                            ' are drawn bold; only bold rows may be checked or get the Enabled or
                            ' Disabled status.
                            If InStr(1, DisplayName, "TEST", CompareMethod.Text) > 0 And _
                                InStr(1, [Alias], "TEST", CompareMethod.Text) > 0 Then
                                ' Each subitem gets its own bold font as well, because the row
                                ' font alone does not reach the subitems.
                                oItem.Font = New Font(oItem.Font, oItem.Font.Style Or FontStyle.Bold)
                                For i = 0 To oItem.SubItems.Count - 1
                                    oItem.SubItems(i).Font = New Font(oItem.SubItems(i).Font, oItem.SubItems(i).Font.Style Or FontStyle.Bold)
                                Next
                            End If
                            oItem = Nothing
                        End If
                    End If
                End If
                rs.MoveNext()
            Loop
            ' In this second pass, each mailbox row's status, image and tooltip are set from the
            ' store list. A row starts as "Can't enable" and is counted as disabled. While
            ' installed, it leaves that state only if a checked store row has the same text as its
            ' column 5, and then only if the row is bold.
            For nItem = 0 To ListView2.Items.Count - 1
                lvItem = ListView2.Items(nItem)
                sStatus = "Can't enable"
                sImageKey = "CANTRUN2"
                DisabledMbxCount += 1
                sToolTip = "Cannot enable Sent items moving while COM+ application is not installed."
                If btnInstall.Text = "Uninstall" Then
                    sToolTip = "Cannot enable Sent items moving while appropriated Mailbox store is unchecked."
                    For i = 0 To ListView1.Items.Count - 1
                        If lvItem.SubItems(5).Text = ListView1.Items(i).Text And ListView1.Items(i).Checked Then
                            If Not lvItem.Font.Bold Then
                                sToolTip = "DEMO version can handle the bolded items only."
                            Else
                                If lvItem.Checked Then
                                    sStatus = "Enabled"
                                    sImageKey = "Enabled"
                                    sToolTip = "Sent items moving from this mailbox is enabled. Uncheck to disable."
                                    ' Undoes the disabled count made at the top of the pass, so
                                    ' "Disabled" counts both "Can't enable" rows and "Disabled"
                                    ' rows.
                                    DisabledMbxCount -= 1
                                    EnabledMbxCount += 1
                                Else
                                    sStatus = "Disabled"
                                    sImageKey = "Disabled"
                                    sToolTip = "Sent items moving from this mailbox is disabled. Check to enable."
                                End If
                            End If
                            ' The first matching store row decides the status.
                            Exit For
                        End If
                    Next
                End If
                lvItem.SubItems(1).Text = sStatus
                lvItem.ToolTipText = sToolTip
                lvItem.ImageKey = sImageKey
                lvItem = Nothing
            Next
            For nCol = 0 To ListView1.Columns.Count - 1
                ' LVSCW_AUTOSIZE_USEHEADER sizes each column to the wider of its header and its
                ' contents; the store list's first column then gets 20 extra pixels.
                SendMessage(ListView1.Handle, LVM_SETCOLUMNWIDTH, nCol, LVSCW_AUTOSIZE_USEHEADER)
            Next
            ListView1.Columns(0).Width = ListView1.Columns(0).Width + 20
            For nCol = 0 To ListView2.Columns.Count - 1
                SendMessage(ListView2.Handle, LVM_SETCOLUMNWIDTH, nCol, LVSCW_AUTOSIZE_USEHEADER)
            Next
            ToolStripProgressBar1.Value = 0
        End If
        ' With no checked store, the button offers "Check All" and is usable only while installed;
        ' with any checked store, it offers "Uncheck All".
        If CheckedStoresCount > 0 Then
            lblCheckedStores.Text = "Checked: " & CStr(CheckedStoresCount)
            btnUncheckStores.Text = "Uncheck All"
            btnUncheckStores.Enabled = True
        Else
            btnUncheckStores.Text = "Check All"
            btnUncheckStores.Enabled = (btnInstall.Text = "Uninstall")
        End If

        lblUncheckedStores.Text = "Unchecked: " & CStr(UncheckedStoresCount)
        If CheckedMbxCount > 0 Then
            lblCheckedMbx.Text = "Checked: " & CStr(CheckedMbxCount)
            btnUncheckMbx.Text = "Uncheck All"
            btnUncheckMbx.Enabled = True
        Else
            btnUncheckMbx.Text = "Check All"
            ' The mailbox Check All also needs at least one checked store, because only mailboxes
            ' of checked stores can be enabled.
            btnUncheckMbx.Enabled = ((btnInstall.Text = "Uninstall") And (ListView1.CheckedItems.Count > 0))
        End If
        lblUncheckedMbx.Text = "Unchecked: " & CStr(UncheckedMbxCount)
        lblEnabledMbx.Text = "Enabled: " & CStr(EnabledMbxCount)
        lblDisabledMbx.Text = "Disabled: " & CStr(DisabledMbxCount)

        rs.Close() : rs = Nothing
        oCmd = Nothing

        ' Only the lists rebuilt in this call are re-enabled and given back their colours.
        If sMode = "both" Or sMode = "stores" Then
            ListView1.Enabled = True
            ListView1.BackColor = lvwItemBackColor1
            ListView1.Visible = True
        End If
        If sMode = "both" Or sMode = "mbx" Then
            ListView2.Enabled = True
            ListView2.BackColor = lvwItemBackColor2

            ListView2.Visible = True
        End If

    End Sub
    ''' <summary>
    ''' Looks for an item named sName directly inside a folder of the mailbox or folder at
    ''' sParentUrl. It returns 1 if the item is found, 0 if not, and -1 on any error, and Filter is
    ''' appended after the WHERE clause as extra conditions. The connection passed in is opened on
    ''' the URL and closed before return, so one connection object such as cnn1 can serve repeated
    ''' calls.
    ''' </summary>
    Function CheckItemExists(ByVal sParentUrl As String, ByVal SubFolderName As String, _
        ByVal sName As String, ByVal Filter As String, _
        ByVal ShowErrors As Boolean, ByVal cn As ADODB.Connection) As Integer
        Dim bClose As Boolean
        Dim rsSearch As New ADODB.Recordset()
        Dim rootRecord As New ADODB.Record()
        Dim rootRecord1 As New ADODB.Record()
        Dim query As String, sUrl As String
        Err.Clear()
        ' On success, control also falls through to L0 with Err.Number at 0, so the cleanup runs
        ' on both paths.
        On Error GoTo L0

        CheckItemExists = -1

        sUrl = sParentUrl
        bClose = False
        ' A missing connection, or an object that is not a Connection, is replaced by a new
        ' ExOLEDB connection.
        If Not (Not cn Is Nothing And TypeName(cn) = "Connection") Then
            cn = CreateObject("ADODB.Connection")
            cn.Provider = "ExOLEDB.DataSource"
            bClose = True
        End If
        cn.ConnectionString = sUrl
        cn.Open(sUrl)
        ' Open the Record object on the root folder.
        If StrComp(SubFolderName, "inbox", CompareMethod.Text) = 0 Then
            rootRecord1.Open(sUrl, cn, ADODB.ConnectModeEnum.adModeRead)
            If rootRecord1.Fields.Count > 0 Then
                sUrl = rootRecord1.Fields("urn:schemas:httpmail:inbox").Value.ToString()
            End If
            rootRecord1.Close()
        Else
            sUrl = sUrl & "/" & SubFolderName
        End If
        ' Opening the folder record fails if the folder is missing, which sends control to L0 with
        ' the result -1.
        rootRecord.Open(sUrl, cn, ADODB.ConnectModeEnum.adModeRead)
        ' Shallow traversal searches only the folder's direct contents. The query becomes: select
        ' "DAV:displayname" from scope ('shallow traversal of "<url>"') WHERE "DAV:displayname" =
        ' '<name>', followed by Filter.
        query = "select "
        query = query & " ""DAV:displayname"""
        query = query & " from scope ('shallow traversal of """
        query = query & sUrl
        query = query & """') "
        query = query & " WHERE ""DAV:displayname"" = '" & sName & "'"
        query = query & Filter
        rsSearch.Open(query, cn)
        ' Any returned row counts as a match; the number of rows is not used.
        If rsSearch.EOF Then
            CheckItemExists = 0
        Else
            CheckItemExists = 1
        End If
        If Not rsSearch.State = 0 Then rsSearch.Close()
        If Not rootRecord.State = ADODB.ObjectStateEnum.adStateClosed Then rootRecord.Close()
L0:
        ' State 0 means closed, so only an open connection is closed here.
        If Not cn.State = 0 Then cn.Close()
        rsSearch = Nothing
        rootRecord = Nothing
        If bClose Then cn = Nothing
        ' On error the result is forced to -1 and, if asked, a time-stamped line with the URL and
        ' the error is put at the top of txtErr.
        If Err.Number <> 0 Then
            CheckItemExists = -1
            If ShowErrors Then
                With txtErr
                    .Text = "[" & Now & "] " & sUrl & " - ERROR: " & _
                        Err.Number & " " & Err.Description & vbCrLf & vbCrLf & _
                        .Text
                End With
            End If
        End If
    End Function

    ''' <summary>
    ''' Writes a hidden store event registration item named itemName into SubFolderName of the
    ''' mailbox at FolderURL, inside a transaction. It returns the folder URL it wrote to, or "" on
    ''' error, and callers treat a non-empty result as success.
    ''' </summary>
    Function CreateRegistrationItem(ByVal FolderURL As String, ByVal SubFolderName As String, _
        ByVal itemName As String, ByVal EventMethod As String, _
        ByVal SinkClass As String, ByVal MatchScope As String, _
        ByVal Criteria As String, ByVal Priority As String, Optional ByVal ShowErrors As Boolean = True) As String
        Dim cn As New ADODB.Connection
        Dim rootRecord As New ADODB.Record
        Dim nTrans As Integer

        Err.Clear()
        ' As in CheckItemExists, success falls through to L0 with Err.Number at 0.
        On Error GoTo L0

        CreateRegistrationItem = ""

        If Not cn Is Nothing AndAlso Not rootRecord Is Nothing Then
            cn.Provider = "exoledb.datasource"
            ' The function's own return value doubles as the working URL while it runs, and it
            ' holds the final folder URL on success.
            CreateRegistrationItem = FolderURL
            cn.ConnectionString = CreateRegistrationItem
            cn.Open(CreateRegistrationItem)
            ' Open the Record object on the root folder.
            If StrComp(SubFolderName, "inbox", CompareMethod.Text) = 0 Then
                rootRecord.Open(CreateRegistrationItem, cn, ADODB.ConnectModeEnum.adModeRead)
                If rootRecord.Fields.Count > 0 Then
                    CreateRegistrationItem = rootRecord.Fields("urn:schemas:httpmail:inbox").Value.ToString()
                End If
                rootRecord.Close()
            Else
                CreateRegistrationItem = CreateRegistrationItem & "/" & SubFolderName
            End If
            ' BeginTrans returns the new nesting level, which is 1 for a fresh connection; L0 uses
            ' nTrans > 0 to tell whether a transaction was started.
            nTrans = cn.BeginTrans()
            ' adCreateOverwrite replaces an existing item of the same name, so saving twice still
            ' leaves one registration; adDelayFetchFields delays loading fields until they are
            ' used.
            rootRecord.Open(CreateRegistrationItem & "/" & itemName, cn, ADODB.ConnectModeEnum.adModeReadWrite, _
                ADODB.RecordCreateOptionsEnum.adCreateOverwrite, ADODB.RecordOpenOptionsEnum.adDelayFetchFields)
            With rootRecord.Fields
                .Item("DAV:contentclass").Value = PROP_CONTENTCLASS
                .Item(PROP_EVENTMETHOD).Value = EventMethod
                .Item(PROP_SINKCLASS).Value = SinkClass
                .Item(PROP_MATCHSCOPE).Value = MatchScope
                .Item(PROP_CRITERIA).Value = Criteria
                .Item(PROP_PRIORITY).Value = Priority
                ' The item is created hidden; the callers' CheckItemExists filter looks for
                ' DAV:ishidden = true to find it.
                .Item("DAV:ishidden").Value = True
                .Update()
            End With
            rootRecord.Close()
            cn.CommitTrans()

        End If

L0:
        rootRecord = Nothing
        ' An error inside the transaction rolls it back before the connection closes.
        If Err.Number <> 0 And nTrans > 0 Then cn.RollbackTrans()
        If cn.State <> ADODB.ObjectStateEnum.adStateClosed Then cn.Close()
        cn = Nothing
        If Err.Number <> 0 Then
            ' Any error empties the result, which callers read as failure.
            CreateRegistrationItem = ""
            If ShowErrors Then
                With txtErr
                    .Text = "[" & Now & "] " & FolderURL & " - ERROR: " & _
                        Err.Number & " " & Err.Description & vbCrLf & vbCrLf & _
                        .Text
                End With
            End If
        End If
    End Function
    ''' <summary>
    ''' Deletes itemName from SubFolderName of the mailbox or folder at FolderURL. It returns True
    ''' on success and False on any error, optionally logging the error.
    ''' </summary>
    Function RemoveItem(ByVal FolderURL As String, _
        ByVal SubFolderName As String, ByVal itemName As String, _
        Optional ByVal ShowErrors As Boolean = True) As Boolean
        Dim cn As New ADODB.Connection
        Dim rootRecord As New ADODB.Record
        Dim sUrl As String

        Err.Clear()
        RemoveItem = True
        On Error GoTo L0

        If Not cn Is Nothing AndAlso Not rootRecord Is Nothing Then
            cn.Provider = "exoledb.datasource"
            sUrl = FolderURL

            cn.ConnectionString = sUrl
            ' ConnectionString already holds the URL, so Open needs no argument here.
            cn.Open()
            ' Open the Record object on the root folder.
            If StrComp(SubFolderName, "inbox", CompareMethod.Text) = 0 Then
                rootRecord.Open(sUrl, cn, ADODB.ConnectModeEnum.adModeRead)
                If rootRecord.Fields.Count > 0 Then
                    sUrl = rootRecord.Fields("urn:schemas:httpmail:inbox").Value.ToString()
                End If
                rootRecord.Close()
            Else
                sUrl = sUrl & "/" & SubFolderName
            End If
            ' The item is opened read-write first, so a missing item raises an error and gives
            ' False before DeleteRecord runs.
            rootRecord.Open(sUrl & "/" & itemName, cn, ADODB.ConnectModeEnum.adModeReadWrite)
            rootRecord.DeleteRecord(sUrl & "/" & itemName)
        End If

L0:
        ' The cleanup runs on both paths; the record may still be open when DeleteRecord failed.
        If rootRecord.State <> ADODB.ObjectStateEnum.adStateClosed Then rootRecord.Close()
        rootRecord = Nothing
        If cn.State <> ADODB.ObjectStateEnum.adStateClosed Then cn.Close()
        cn = Nothing
        If Err.Number <> 0 Then
            RemoveItem = False
            If ShowErrors Then
                With txtErr
                    .Text = "[" & Now & "] " & FolderURL & " - ERROR: " & _
                        Err.Number & " " & Err.Description & vbCrLf & vbCrLf & _
                        .Text
                End With
            End If
        End If
    End Function

    ''' <summary>
    ''' Sets ClusterName to the short name of the current Windows user's home mailbox server, found
    ''' by sAMAccountName; with no matching user, it stays "".
    ''' </summary>
    Sub GetClusterName()
        Dim User As String, oCmd As ADODB.Command
        Dim sSQL As String, i As Integer
        Dim rs As ADODB.Recordset

        ClusterName = ""
        User = GetUserName()
        ' The user name goes into the filter as it stands, so an exact sAMAccountName match is
        ' needed.
        sSQL = "SELECT msExchHomeServerName FROM '" & strSearchRoot & _
            "' WHERE objectcategory='person' AND sAMAccountName='" & User & "'"

        oCmd = CreateObject("ADODB.Command")
        With oCmd
            .ActiveConnection = cnn
            .CommandText = sSQL
            .Properties("searchscope").Value = ActiveDs.ADS_SCOPEENUM.ADS_SCOPE_SUBTREE
            .Properties("cache results").Value = False
            .Properties("Chase Referrals").Value = ActiveDs.ADS_CHASE_REFERRALS_ENUM.ADS_CHASE_REFERRALS_EXTERNAL _
                Or ActiveDs.ADS_CHASE_REFERRALS_ENUM.ADS_CHASE_REFERRALS_SUBORDINATE
        End With
        rs = oCmd.Execute()

        ' Uses the same cut as GetUsersWithMailboxes, the text after the last "CN=":
        ' ".../CN=SERVERS/CN=EXVS1" gives "EXVS1".
        If Not rs.EOF Then
            User = UCase(rs.Fields("msExchHomeServerName").Value & "")
            i = InStrRev(User, "CN=")
            If i > 0 And i + 3 <= Len(User) Then
                User = Mid(User, i + 3)
            End If
            ClusterName = User
        End If
        rs.Close()
        rs = Nothing
        oCmd = Nothing
    End Sub

    Private Function GetUserName() As String
        GetUserName = System.Environment.UserName
    End Function

    Private Function GetDomainNetBIOSName() As String
        GetDomainNetBIOSName = System.Environment.UserDomainName
    End Function

    ''' <summary>
    ''' Index picks one of the numbered combo and textbox pairs inside frameComPlus by control name,
    ''' so "1" gives List11 and txtSpamFolder1. Choosing "delete" (trimmed, in any case) sets the
    ''' folder box to "[NULL]" and locks it; any other choice clears the box and unlocks it.
    ''' </summary>
    Private Sub HandleAction(ByVal Index As String)
        Dim cb1 As ComboBox, txt As TextBox

        If blnNotFirstTime Then
            cb1 = DirectCast(frameComPlus.Controls("List1" & Index), ComboBox)
            txt = DirectCast(frameComPlus.Controls("txtSpamFolder" & Index), TextBox)
            If StrComp(Trim(cb1.Text), "delete", CompareMethod.Text) = 0 Then
                txt.Text = "[NULL]"
                txt.Enabled = False
            Else
                txt.Text = ""
                txt.Enabled = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' Each of these forwards one numbered combo box to HandleAction.
    ''' </summary>
    Private Sub List10_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        HandleAction("0")
    End Sub

    Private Sub List11_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        HandleAction("1")
    End Sub

    Private Sub List12_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        HandleAction("2")
    End Sub

    Private Sub List13_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        HandleAction("3")
    End Sub

    ''' <summary>
    ''' Keeps a pair usable only while its tag box has text. An empty or blank tag resets the combo
    ''' to its first entry and locks it, and clears and locks the folder box.
    ''' </summary>
    Private Sub HandleTag(ByVal Index As String)
        Dim cb1 As ComboBox, txt As TextBox
        Dim txtTag As TextBox = DirectCast(frameComPlus.Controls("txtSpamTag" & Index), TextBox)

        cb1 = DirectCast(frameComPlus.Controls("List1" & Index), ComboBox)
        txt = DirectCast(frameComPlus.Controls("txtSpamFolder" & Index), TextBox)
        If Trim(txtTag.Text) = "" Then
            cb1.SelectedIndex = 0
            cb1.Enabled = False
            txt.Text = ""
            txt.Enabled = False
        Else
            cb1.Enabled = True
            txt.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' A key release in each numbered tag box re-runs HandleTag for that pair.
    ''' </summary>
    Private Sub txtSpamTag0_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        HandleTag("0")
    End Sub

    Private Sub txtSpamTag1_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        HandleTag("1")
    End Sub

    Private Sub txtSpamTag2_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        HandleTag("2")
    End Sub

    Private Sub txtSpamTag3_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        HandleTag("3")
    End Sub

    ''' <summary>
    ''' Starts IEXPLORE.EXE with the address stored in the label's Tag.
    ''' </summary>
    Private Sub ToolStripStatuslblWebSite_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripStatuslblWebSite.Click
        Process.Start("IEXPLORE.EXE", ToolStripStatuslblWebSite.Tag.ToString)
    End Sub

    ''' <summary>
    ''' Clamps the priority box to 0..65535. Prefixing "0" lets an empty box parse as 0; "70000" is
    ''' written back as "65535", and any value below 1 becomes "0".
    ''' </summary>
    Private Sub HandlePriority()
        Dim i As Long
        i = CLng("0" & Trim(txtPriority.Text))
        If i > 65535 Then txtPriority.Text = "65535"
        If i < 1 Then txtPriority.Text = "0"
    End Sub

    ''' <summary>
    ''' The clamp runs on both key release and mouse release, so typed and pasted text are both
    ''' checked.
    ''' </summary>
    Private Sub txtPriority_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtPriority.KeyUp
        HandlePriority()
    End Sub

    Private Sub txtPriority_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles txtPriority.MouseUp
        HandlePriority()
    End Sub

    ''' <summary>
    ''' Installs the COM+ application when the caption says "Install" and removes it otherwise. It
    ''' then rebuilds both lists, which also resets the caption from the real install state; the log
    ''' is shown only if something was written to it.
    ''' </summary>
    Private Sub btnInstall_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnInstall.Click
        StartAction()
        btnClearErrLog_Click(Nothing, EventArgs.Empty)
        If btnInstall.Text = "Install" Then
            AddComPlusApp(strAppName)
        Else
            RemoveComPlusApp(strAppName)
        End If
        RefreshLists()
        If txtErr.Text <> "" Then
            txtErr.Visible = True
            btnClearErrLog.Visible = True
        Else
            btnClearErrLog_Click(Nothing, EventArgs.Empty)
        End If
        EndAction()
    End Sub

    ''' <summary>
    ''' Locks the form for a long operation. It disables the frames and buttons, hides the counters,
    ''' resets both "marked to change" counters and hides the list headers. It also sets the status
    ''' lamp to the website label's colour, which tells EndAction to recompute the status.
    ''' RefreshLists calls this pair itself, so inside RegUnReg or MarkUnMark the inner EndAction
    ''' re-enables the form before the outer one runs.
    ''' </summary>
    Private Sub StartAction()
        Dim i As Integer
        Cursor = Cursors.WaitCursor
        btnInstall.Enabled = False
        frameComPlus.Enabled = False
        frameStores.Enabled = False
        frameMbx.Enabled = False
        frameParameters.Enabled = False
        btnUncheckStores.Enabled = False
        btnUncheckMbx.Enabled = False
        lblCheckedMbx.Visible = False
        lblUncheckedMbx.Visible = False
        lblCheckedStores.Visible = False
        lblUncheckedStores.Visible = False
        lblDisabledMbx.Visible = False
        lblEnabledMbx.Visible = False
        lblMarkedToChangeMbx.Visible = False
        btnRefreshMbx.Enabled = False
        btnRefreshStores.Enabled = False
        ' Keeps the text up to the colon and appends " 0": in "Marked: 3", ": " starts at the
        ' colon, so Mid keeps "Marked:" and the result is "Marked: 0". Without ": ", the whole
        ' label becomes " 0".
        i = InStr(lblMarkedToChangeMbx.Text, ": ")
        lblMarkedToChangeMbx.Text = Mid(lblMarkedToChangeMbx.Text, 1, i) & " 0"
        lblMarkedToChangeStores.Visible = False
        i = InStr(lblMarkedToChangeStores.Text, ": ")
        lblMarkedToChangeStores.Text = Mid(lblMarkedToChangeStores.Text, 1, i) & " 0"
        ListView1.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        ListView2.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        txtPriority.Enabled = False
        txtPriority.Refresh()
        txtClusterName.Enabled = False
        txtClusterName.Refresh()
        ToolStripStatusLabel4.BackColor = ToolStripStatuslblWebSite.BackColor
        ToolStripStatuslblStatus.Text = "Status: unknown.  Please wait..."
        StatusStrip1.Refresh()
    End Sub

    ''' <summary>
    ''' Undoes StartAction. The counters are shown only while installed, and the "marked to change"
    ''' labels stay hidden until an ItemCheck or Check All shows them again.
    ''' </summary>
    Sub EndAction()
        ' The status is recomputed only when StartAction left the lamp at its reset colour.
        If ToolStripStatusLabel4.BackColor = ToolStripStatuslblWebSite.BackColor Then AppStatus()
        frameComPlus.Enabled = True
        frameStores.Enabled = True
        frameMbx.Enabled = True
        frameParameters.Enabled = True
        txtPriority.Enabled = True
        txtPriority.Refresh()
        txtClusterName.Enabled = True
        txtClusterName.Refresh()
        ' Show the list counters depending on COM+ object install status
        Dim blnVisible As Boolean = (btnInstall.Text <> "Install")
        lblCheckedMbx.Visible = blnVisible
        lblUncheckedMbx.Visible = blnVisible
        lblCheckedStores.Visible = blnVisible
        lblUncheckedStores.Visible = blnVisible
        lblDisabledMbx.Visible = blnVisible
        lblEnabledMbx.Visible = blnVisible
        btnInstall.Enabled = True
        btnRefreshMbx.Enabled = True
        btnRefreshStores.Enabled = True
        ListView1.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Clickable
        ListView2.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Clickable

        Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Shows a red lamp and "stopped" while the COM+ application is missing, and a green lamp and
    ''' "started" otherwise, reading the state from the btnInstall caption.
    ''' </summary>
    Sub AppStatus()
        If btnInstall.Text = "Install" Then
            ToolStripStatuslblStatus.Text = "Status: stopped. Reason: COM+ object is not installed."
            ToolStripStatusLabel4.BackColor = Color.Red
        Else
            ToolStripStatuslblStatus.Text = "Status: started"
            ToolStripStatusLabel4.BackColor = Color.Green
        End If
        StatusStrip1.Refresh()
    End Sub

    ''' <summary>
    ''' Header clicks on each list go to HandleColumnClick together with that list's own sorter.
    ''' </summary>
    Private Sub ListView1_ColumnClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles ListView1.ColumnClick
        HandleColumnClick(e.Column, lvwColumnSorter1, ListView1)
    End Sub

    Private Sub ListView2_ColumnClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles ListView2.ColumnClick
        HandleColumnClick(e.Column, lvwColumnSorter2, ListView2)
    End Sub

    ''' <summary>
    ''' Refreshes only the store list, unless the mailbox list has pending marks, in which case both
    ''' lists are rebuilt.
    ''' </summary>
    Private Sub btnRefreshStores_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRefreshStores.Click
        Dim sMode As String
        If lblMarkedToChangeMbx.Visible Then
            sMode = "both"
        Else
            sMode = "stores"
        End If
        RefreshLists(sMode)
    End Sub

    ''' <summary>
    ''' The mirror rule for the mailbox list: both lists are rebuilt when the store list has pending
    ''' marks.
    ''' </summary>
    Private Sub btnRefreshMbx_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRefreshMbx.Click
        Dim sMode As String
        If lblMarkedToChangeStores.Visible Then
            sMode = "both"
        Else
            sMode = "mbx"
        End If
        RefreshLists(sMode)
    End Sub

    ''' <summary>
    ''' Applies the pending store rows. For each red row, the registration item is removed from
    ''' strSubFolder of the system mailbox named in column 1, and then written again if the row is
    ''' checked, so a checked row gets a freshly written registration. Calls go through the COM
    ''' object when blnPrevUseLocalSystemAccount is set, and otherwise through the form's own
    ''' methods; afterwards the lists named by sMode are rebuilt.
    ''' </summary>
    Sub RegUnReg(ByVal LV As System.Windows.Forms.ListView, ByVal strScope As String, _
            ByVal strSubFolder As String, ByVal sMode As String)
        Dim j As Integer, nSelectedIndex As Integer = -1, strRes As String
        Dim strItemDesc As String, strFolderURL As String

        StartAction()

        If blnPrevUseLocalSystemAccount Then
            objComObject = CreateObject("CentralUniSent.CentralUniSent.CentralUniSentCls")
        Else
            objComObject = Nothing
        End If

        ' The first selected row index is saved and restored after the loop.
        If LV.SelectedIndices.Count > 0 Then
            nSelectedIndex = LV.SelectedIndices(0)
        End If
        btnClearErrLog_Click(Nothing, EventArgs.Empty)
        With LV.Items
            For j = 0 To .Count - 1
                If .Item(j).ForeColor = Color.Red Then
                    strItemDesc = Trim(.Item(j).SubItems(1).Text)
                    If strItemDesc <> "" Then
                        ' The system mailbox name from column 1 is appended to FolderURL to give
                        ' that mailbox's URL.
                        strFolderURL = FolderURL & "/" & strItemDesc
                        If objComObject Is Nothing Then
                            strRes = RemoveRegItem(strFolderURL, strSubFolder, "CentralUniSent.reg")
                        Else
                            strRes = CStr(objComObject.RemoveRegItem(strFolderURL, strSubFolder, "CentralUniSent.reg"))
                        End If
                        ' Results of two characters or fewer are status codes; longer ones are
                        ' error texts for the log.
                        If Len(strRes) > 2 Then
                            txtErr.Text = strRes & vbCrLf & vbCrLf & txtErr.Text
                        End If
                        If .Item(j).Checked Then
                            If objComObject Is Nothing Then
                                ' The registration fires on onsyncsave, runs the sink class named
                                ' here, uses strScope as its match scope, matches only items that
                                ' are not hidden, and takes its priority from txtPriority.
                                strRes = CreateRegItem(strFolderURL, strSubFolder, "CentralUniSent.reg", "onsyncsave", _
                                    "CentralUniSent.CentralUniSent.CentralUniSentCls", strScope, _
                                    " WHERE ""DAV:ishidden"" = FALSE", txtPriority.Text)
                            Else
                                strRes = CStr(objComObject.CreateRegItem(strFolderURL, strSubFolder, "CentralUniSent.reg", "onsyncsave", _
                                    "CentralUniSent.CentralUniSent.CentralUniSentCls", strScope, _
                                    " WHERE ""DAV:ishidden"" = FALSE", txtPriority.Text))
                            End If
                            If Len(strRes) > 2 Then
                                txtErr.Text = strRes & vbCrLf & vbCrLf & txtErr.Text
                            End If
                        End If
                    End If
                End If
            Next
            If nSelectedIndex > -1 And nSelectedIndex < .Count Then
                .Item(nSelectedIndex).Selected = True
            End If
        End With
        ' Rebuilding the lists named by sMode drops their red marks and reads back the real state
        ' from the store.
        RefreshLists(sMode)
        If Not objComObject Is Nothing Then objComObject = Nothing
        EndAction()
    End Sub

    ''' <summary>
    ''' Re-reads the COM+ install state and rebuilds the lists named by sMode, keeping the selected
    ''' row positions. On Error Resume Next lets each step fail without stopping the ones after it.
    ''' </summary>
    Private Sub RefreshLists(Optional ByVal sMode As String = "both")
        Dim sDllFile As String

        Dim nSelectedIndex1 As Integer = -1, nSelectedIndex2 As Integer = -1
        On Error Resume Next
        StartAction()

        ' The COM object is created once here and released at the end; while it exists, the
        ' lookups in GetUsersWithMailboxes go through it.
        If blnPrevUseLocalSystemAccount Then
            If objComObject Is Nothing Then
                objComObject = CreateObject("CentralUniSent.CentralUniSent.CentralUniSentCls")
            End If
        End If
        If sMode = "both" Or sMode = "stores" Then
            ' Each refreshed list's sorter is set to descending before column 0 is passed to
            ' HandleColumnClick, so every refresh starts from the same sort state.
            lvwColumnSorter1.Order = SortOrder.Descending
            HandleColumnClick(0, lvwColumnSorter1, ListView1)
        End If
        If sMode = "both" Or sMode = "mbx" Then
            lvwColumnSorter2.Order = SortOrder.Descending
            HandleColumnClick(0, lvwColumnSorter2, ListView2)
        End If
        ' Selections are kept by position only, so after a rebuild the same index may hold a
        ' different row; an index past the new end is dropped.
        If ListView1.SelectedIndices.Count > 0 Then nSelectedIndex1 = ListView1.SelectedIndices(0)
        If ListView2.SelectedIndices.Count > 0 Then nSelectedIndex2 = ListView2.SelectedIndices(0)

        ' The btnInstall caption set here is what the rest of the form reads as the install state.
        If Not CheckComPlusAppExists(strAppName) Then
            btnInstall.Text = "Install"
            lblCOMPLUSStatus.ForeColor = Color.Red
            lblCOMPLUSStatus.Text = "NOT INSTALLED"
            ' While the application is missing, a log line is added if the DLL needed for
            ' installing is not in the current directory.
            sDllFile = Dir(CurDir() & "\" & "CentralUniSent.dll")
            If sDllFile = "" Then
                txtErr.Text = "[" & Now & "] " & _
                    "File " & CurDir() & "\" & "CentralUniSent.dll not found. COM+ application cannot be installed." & _
                    vbCrLf & vbCrLf & txtErr.Text
            End If

        Else
            btnInstall.Text = "Uninstall"
            lblCOMPLUSStatus.ForeColor = Color.Green
            lblCOMPLUSStatus.Text = "INSTALLED"
        End If
        If blnIsClusterNode Then
            GetClusterName()
        End If
        ' blnInteractive is off while rows are added and checked, so the ItemCheck handlers don't
        ' treat the fill as user edits.
        blnInteractive = False
        GetUsersWithMailboxes(sMode)
        blnInteractive = True
        If nSelectedIndex1 > -1 And nSelectedIndex1 < ListView1.Items.Count Then
            ListView1.Items.Item(nSelectedIndex1).Selected = True
            ListView1.Items.Item(nSelectedIndex1).EnsureVisible()
        End If
        If nSelectedIndex2 > -1 And nSelectedIndex2 < ListView2.Items.Count Then
            ListView2.Items.Item(nSelectedIndex2).Selected = True
            ListView2.Items.Item(nSelectedIndex2).EnsureVisible()
        End If
        If txtErr.Text <> "" Then
            txtErr.Visible = True
            btnClearErrLog.Visible = True
        Else
            btnClearErrLog_Click(Nothing, EventArgs.Empty)
        End If
        If Not objComObject Is Nothing Then objComObject = Nothing
        EndAction()

        ' msg is shown at the end of each refresh whenever it holds text; nothing here clears it.
        If msg <> "" Then
            MsgBox(msg, MsgBoxStyle.Exclamation, Me.Text)
        End If
    End Sub

    ''' <summary>
    ''' Processes the red store rows, using the row text and column 1 as address candidates. Checked
    ''' rows get a registration item in StoreEvents/GlobalEvents and unchecked rows have it removed,
    ''' with several URLs tried in turn. A row turns black once the store matches its check state,
    ''' and otherwise it stays red.
    ''' </summary>
    Sub subRegisterSW()
        Dim blnRes As Boolean, strRes As String
        Dim nPos As Integer, nCheck As Integer, i As Integer, s As String, s1 As String
        ' Extra conditions for CheckItemExists that match only hidden items that are not folders,
        ' the kind CreateRegistrationItem writes.
        Const strFind As String = " AND ""DAV:ishidden"" = true AND ""DAV:isfolder"" = false "
        Dim strAddr As String, strBadAddr As String
        Dim strScope As String = "ANY"
        Dim strScopeItem As String = "StoreEvents/GlobalEvents"

        txtErr.Text = ""
        nCheck = ListView1.Items.Count - 1
        ToolStripProgressBar1.Minimum = 0
        ToolStripProgressBar1.Maximum = nCheck + 1
        ' nCheck is reused inside the loop, but a VB For loop evaluates its bound once at the
        ' start, so the number of passes is fixed.
        For nPos = 0 To nCheck
            ToolStripProgressBar1.Value = nPos + 1
            If ListView1.Items.Item(nPos).ForeColor = Color.Red Then
                strBadAddr = Trim(ListView1.Items.Item(nPos).Text)
                strAddr = Trim(ListView1.Items.Item(nPos).SubItems(1).Text)
                i = InStrRev(strAddr, "@")
                s = strAddr : s1 = strAddr
                If i > 1 Then
                    s = Mid(s, 1, i - 1)
                    s1 = Mid(s1, i + 1)
                End If
                If ListView1.Items.Item(nPos).Checked Then
                    strRes = ""
                    If s <> "" And s1 <> "" Then
                        strAddr = "http://" & ComputerName & "/exadmin/" & s1 & "/mbx/" & s
                        strRes = CreateRegistrationItem(strAddr, strScopeItem, _
                            "CentralUniSent.reg", "onsyncsave", _
                            "CentralUniSent.CentralUniSent.CentralUniSentCls", strScope, _
                            " WHERE ""DAV:ishidden"" = FALSE", txtPriority.Text, False)
                    End If
                    ' Each further attempt runs only while all earlier ones failed, and only the
                    ' final attempt for a row logs its error, so one failing row adds a single log
                    ' entry.
                    If s <> "" AndAlso strRes = "" Then
                        strAddr = FolderURL & "/" & s
                        If strBadAddr = "" Then
                            strRes = CreateRegistrationItem(strAddr, strScopeItem, _
                                "CentralUniSent.reg", "onsyncsave", _
                                "CentralUniSent.CentralUniSent.CentralUniSentCls", strScope, _
                                " WHERE ""DAV:ishidden"" = FALSE", txtPriority.Text, True)
                        Else
                            strRes = CreateRegistrationItem(strAddr, strScopeItem, _
                            "CentralUniSent.reg", "onsyncsave", _
                            "CentralUniSent.CentralUniSent.CentralUniSentCls", strScope, _
                            " WHERE ""DAV:ishidden"" = FALSE", txtPriority.Text, False)
                        End If
                    End If
                    If strBadAddr <> "" AndAlso strRes = "" Then
                        strAddr = FolderURL & "/" & strBadAddr
                        strRes = CreateRegistrationItem(strAddr, strScopeItem, _
                        "CentralUniSent.reg", "onsyncsave", _
                        "CentralUniSent.CentralUniSent.CentralUniSentCls", strScope, _
                        " WHERE ""DAV:ishidden"" = FALSE", txtPriority.Text, True)
                    End If
                    ' A non-empty result means one attempt succeeded; otherwise the row is
                    ' unchecked, but only when the log has text.
                    If Len(strRes) > 0 Then
                        ListView1.Items.Item(nPos).ForeColor = Color.Black
                    Else
                        If Len(txtErr.Text) > 0 Then
                            txtErr.Visible = True
                            btnClearErrLog.Visible = True
                            ListView1.Items.Item(nPos).Checked = False
                        End If
                    End If

                Else
                    ' if user is unchecked then
                    strAddr = FolderURL & "/" & s
                    ' Removal tries FolderURL and then FolderURL1 with the local part, then both
                    ' roots with the row text if it is not empty, stopping at the first success.
                    blnRes = RemoveItem(strAddr, strScopeItem, "CentralUniSent.reg", False)
                    If Not blnRes Then
                        strAddr = FolderURL1 & "/" & s
                        blnRes = RemoveItem(strAddr, strScopeItem, "CentralUniSent.reg", False)
                    End If
                    If strBadAddr <> "" Then
                        If Not blnRes Then
                            strAddr = FolderURL & "/" & strBadAddr
                            blnRes = RemoveItem(strAddr, strScopeItem, "CentralUniSent.reg", False)
                        End If
                        If Not blnRes Then
                            strAddr = FolderURL1 & "/" & strBadAddr
                            blnRes = RemoveItem(strAddr, strScopeItem, "CentralUniSent.reg", False)
                        End If
                    End If
                    If blnRes Then
                        ListView1.Items.Item(nPos).ForeColor = Color.Black
                    Else
                        ' When every removal failed, a row whose item is not found (0) at the last
                        ' URL tried still counts as done; -1 or 1 keeps it red.
                        nCheck = CheckItemExists(strAddr, "StoreEvents/GlobalEvents", "CentralUniSent.reg", strFind, False, cnn1)
                        If nCheck = 0 Then
                            ListView1.Items.Item(nPos).ForeColor = Color.Black
                        Else
                            If Len(txtErr.Text) > 0 Then
                                txtErr.Visible = True
                                btnClearErrLog.Visible = True
                            End If
                        End If
                    End If
                End If
            End If
        Next
        ToolStripProgressBar1.Value = 0
        btnChangeStores.Enabled = False
    End Sub

    ''' <summary>
    ''' Works like subRegisterSW for the mailbox list, but writes each registration into the
    ''' mailbox's inbox with SHALLOW scope and tries every candidate at FolderURL and then at
    ''' FolderURL1. Column 1 is split at "@" for the first candidate and column 2 gives the second.
    ''' </summary>
    Sub subRegister()
        Dim blnRes As Boolean, strRes As String
        Dim nPos As Integer, nCheck As Integer, i As Integer, s As String, s1 As String
        Const strFind As String = " AND ""DAV:ishidden"" = true AND ""DAV:isfolder"" = false "
        Dim strAddr As String, strBadAddr As String

        'Shallow traversal of MUST be used for the inbox mode
        Dim strScope As String = "SHALLOW"
        ' "inbox" makes the item methods look up the inbox URL from the mailbox root instead of
        ' appending a path.
        Dim strScopeItem As String = "inbox"

        txtErr.Text = ""
        nCheck = ListView2.Items.Count - 1
        ToolStripProgressBar1.Minimum = 0
        ToolStripProgressBar1.Maximum = nCheck + 1
        For nPos = 0 To nCheck
            ToolStripProgressBar1.Value = nPos + 1
            If ListView2.Items.Item(nPos).ForeColor = Color.Red Then
                strBadAddr = Trim(ListView2.Items.Item(nPos).SubItems(2).Text)
                strAddr = Trim(ListView2.Items.Item(nPos).SubItems(1).Text)
                i = InStrRev(strAddr, "@")
                s = strAddr : s1 = strAddr
                If i > 1 Then
                    s = Mid(s, 1, i - 1)
                    s1 = Mid(s1, i + 1)
                End If
                If ListView2.Items.Item(nPos).Checked Then
                    strRes = ""
                    If s <> "" AndAlso strRes = "" Then
                        strAddr = FolderURL & "/" & s
                        If strBadAddr = "" Then
                            strRes = CreateRegistrationItem(strAddr, strScopeItem, _
                                "CentralUniSent.reg", "onsyncsave", _
                                "CentralUniSent.CentralUniSent.CentralUniSentCls", strScope, _
                                " WHERE ""DAV:ishidden"" = FALSE", txtPriority.Text, False)
                            ' Falls back to the plain HTTP root when the /exadmin URL failed.
                            If strRes = "" Then
                                strAddr = FolderURL1 & "/" & s
                                strRes = CreateRegistrationItem(strAddr, strScopeItem, _
                                    "CentralUniSent.reg", "onsyncsave", _
                                    "CentralUniSent.CentralUniSent.CentralUniSentCls", strScope, _
                                    " WHERE ""DAV:ishidden"" = FALSE", txtPriority.Text, True)
                            End If
                        Else
                            strRes = CreateRegistrationItem(strAddr, strScopeItem, _
                            "CentralUniSent.reg", "onsyncsave", _
                            "CentralUniSent.CentralUniSent.CentralUniSentCls", strScope, _
                            " WHERE ""DAV:ishidden"" = FALSE", txtPriority.Text, False)
                            If strRes = "" Then
                                strAddr = FolderURL1 & "/" & s
                                strRes = CreateRegistrationItem(strAddr, strScopeItem, _
                                    "CentralUniSent.reg", "onsyncsave", _
                                    "CentralUniSent.CentralUniSent.CentralUniSentCls", strScope, _
                                    " WHERE ""DAV:ishidden"" = FALSE", txtPriority.Text, False)
                            End If
                        End If
                    End If
                    ' The column 2 candidate is tried only if both URLs for s failed, and only its
                    ' last attempt logs errors.
                    If strBadAddr <> "" AndAlso strRes = "" Then
                        strAddr = FolderURL & "/" & strBadAddr
                        strRes = CreateRegistrationItem(strAddr, strScopeItem, _
                        "CentralUniSent.reg", "onsyncsave", _
                        "CentralUniSent.CentralUniSent.CentralUniSentCls", strScope, _
                        " WHERE ""DAV:ishidden"" = FALSE", txtPriority.Text, False)
                        If strRes = "" Then
                            strAddr = FolderURL1 & "/" & strBadAddr
                            strRes = CreateRegistrationItem(strAddr, strScopeItem, _
                                "CentralUniSent.reg", "onsyncsave", _
                                "CentralUniSent.CentralUniSent.CentralUniSentCls", strScope, _
                                " WHERE ""DAV:ishidden"" = FALSE", txtPriority.Text, True)
                        End If
                    End If
                    If Len(strRes) > 0 Then
                        ListView2.Items.Item(nPos).ForeColor = Color.Black
                    Else
                        If Len(txtErr.Text) > 0 Then
                            txtErr.Visible = True
                            btnClearErrLog.Visible = True
                            ListView2.Items.Item(nPos).Checked = False
                        End If
                    End If

                Else
                    ' if user is unchecked then
                    strAddr = FolderURL & "/" & s
                    blnRes = RemoveItem(strAddr, strScopeItem, "CentralUniSent.reg", False)
                    If Not blnRes Then
                        strAddr = FolderURL1 & "/" & s
                        blnRes = RemoveItem(strAddr, strScopeItem, "CentralUniSent.reg", False)
                    End If
                    If strBadAddr <> "" AndAlso Not blnRes Then
                        strAddr = FolderURL & "/" & strBadAddr
                        blnRes = RemoveItem(strAddr, strScopeItem, "CentralUniSent.reg", False)
                        If Not blnRes Then
                            strAddr = FolderURL1 & "/" & strBadAddr
                            blnRes = RemoveItem(strAddr, strScopeItem, "CentralUniSent.reg", False)
                        End If
                    End If
                    If blnRes Then
                        ListView2.Items.Item(nPos).ForeColor = Color.Black
                    Else
                        ' The same not-found check as for stores, but made in the inbox.
                        nCheck = CheckItemExists(strAddr, "inbox", "CentralUniSent.reg", strFind, False, cnn1)
                        If nCheck = 0 Then
                            ListView2.Items.Item(nPos).ForeColor = Color.Black
                        Else
                            If Len(txtErr.Text) > 0 Then
                                txtErr.Visible = True
                                btnClearErrLog.Visible = True
                            End If
                        End If
                    End If
                End If
            End If
        Next
        ToolStripProgressBar1.Value = 0
        btnChangeMbx.Enabled = False
    End Sub

    ''' <summary>
    ''' Handles a user's click on a store check box. Checking is refused while the COM+ application
    ''' is missing; otherwise the row turns red, the "marked to change" counter rises and the Change
    ''' button is enabled. blnInteractive is cleared during the handler, so check changes that code
    ''' makes inside it, or that KeepCheck makes later, are ignored.
    ''' </summary>
    Private Sub ListView1_ItemCheck(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ItemCheckEventArgs) Handles ListView1.ItemCheck
        Dim j As Integer, iLabel As Long, lvItem As Object, lvForeColor As System.Drawing.Color

        If blnInteractive Then
            blnInteractive = False
            lvItem = ListView1.Items.Item(e.Index)
            ' Setting NewValue back to CurrentValue cancels the click.
            If e.NewValue = System.Windows.Forms.CheckState.Checked And btnInstall.Text = "Install" Then
                e.NewValue = e.CurrentValue
                MsgBox("You cannot check it while COM+ application is not installed.", MsgBoxStyle.Exclamation)
            Else
                lvItem.Selected = True
                lvForeColor = lvItem.ForeColor
                ' Only a row's first change is counted: in "Marked: 2", Mid from j+2 gives "2",
                ' and the label becomes "Marked: 3". A row that is already red is not counted
                ' again, even when it is clicked back.
                If lvForeColor <> Color.Red Then
                    j = InStr(lblMarkedToChangeStores.Text, ": ")
                    iLabel = CLng(Mid(lblMarkedToChangeStores.Text, j + 2))
                    iLabel += 1
                    lblMarkedToChangeStores.Text = Mid(lblMarkedToChangeStores.Text, 1, j) & _
                        " " & CStr(iLabel)
                End If
                lblMarkedToChangeStores.Visible = True
                lvItem.ForeColor = Color.Red
                lvItem.SubItems(1).ForeColor = Color.Red
                btnChangeStores.Enabled = True
            End If
            ' A refused click is also put back after the event, through KeepCheck.
            If e.NewValue = e.CurrentValue Then KeepCheck(ListView1, e)
            blnInteractive = True
        End If
    End Sub

    ''' <summary>
    ''' Handles a user's click on a mailbox check box. Checking is refused, in this order, for rows
    ''' that are not bold, while the COM+ application is missing, and while the row's store is
    ''' unchecked ("Can't enable"); unchecking is always accepted. An accepted click marks the row
    ''' red and counts it once, as in ListView1_ItemCheck.
    ''' </summary>
    Private Sub ListView2_ItemCheck(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ItemCheckEventArgs) Handles ListView2.ItemCheck
        Dim iLabel As Long
        Dim lvItem As ListViewItem
        Dim j As Integer

        If blnInteractive Then
            blnInteractive = False

            lvItem = ListView2.Items.Item(e.Index)
            If e.NewValue = CheckState.Checked And Not lvItem.Font.Bold Then
                e.NewValue = e.CurrentValue
                MsgBox("DEMO version allows you to check the bolded items only.", MsgBoxStyle.Information)
            ElseIf e.NewValue = System.Windows.Forms.CheckState.Checked And btnInstall.Text = "Install" Then
                e.NewValue = e.CurrentValue
                MsgBox("You cannot check it while COM+ application is not installed.", MsgBoxStyle.Exclamation)
            ElseIf e.NewValue = CheckState.Checked And lvItem.SubItems(1).Text = "Can't enable" Then
                e.NewValue = e.CurrentValue
                ' The message names the store taken from column 5.
                MsgBox("You cannot enable Sent items moving while Mailbox store '" & _
                    lvItem.SubItems(5).Text & "' is unchecked.", MsgBoxStyle.Exclamation)
            Else
                lvItem.Selected = True
                If lvItem.ForeColor <> Color.Red Then
                    j = InStr(lblMarkedToChangeMbx.Text, ": ")
                    iLabel = CLng(Mid(lblMarkedToChangeMbx.Text, j + 2))
                    iLabel += 1
                    lblMarkedToChangeMbx.Text = Mid(lblMarkedToChangeMbx.Text, 1, j) & _
                        " " & CStr(iLabel)
                End If
                lblMarkedToChangeMbx.Visible = True
                lvItem.ForeColor = Color.Red
                ' Columns 1 to 4 turn red, while the store key in column 5 keeps its colour.
                For j = 1 To 4
                    lvItem.SubItems(j).ForeColor = Color.Red
                Next
                btnChangeMbx.Enabled = True
            End If
            If e.NewValue = e.CurrentValue Then KeepCheck(ListView2, e)
            blnInteractive = True
        End If
    End Sub

    ''' <summary>
    ''' Mono's ListView makes a check even where ItemCheck set NewValue back, so a refused row is put
    ''' back to its current state once the check has been made.
    ''' </summary>
    Private Sub KeepCheck(ByVal LV As System.Windows.Forms.ListView, ByVal e As System.Windows.Forms.ItemCheckEventArgs)
        ' The reset runs after ItemCheck returns, using the index and old state captured from e,
        ' with blnInteractive off so the handler ignores the change it causes.
        BeginInvoke(Sub()
                        blnInteractive = False
                        LV.Items(e.Index).Checked = (e.CurrentValue = CheckState.Checked)
                        blnInteractive = True
                    End Sub)
    End Sub

    ''' <summary>
    ''' Writes the pending mailbox rows through MarkUnMark, and refreshes both lists if the store
    ''' list also has pending marks.
    ''' </summary>
    Private Sub btnChangeMbx_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnChangeMbx.Click
        Dim sMode As String

        btnChangeMbx.Enabled = False
        If lblMarkedToChangeStores.Visible Then
            sMode = "both"
        Else
            sMode = "mbx"
        End If
        MarkUnMark(ListView2, sMode)
    End Sub

    ''' <summary>
    ''' Writes the pending store rows through RegUnReg with scope "ANY" in the system mailboxes'
    ''' StoreEvents/GlobalEvents folder, and refreshes both lists if mailbox marks are pending.
    ''' </summary>
    Private Sub btnChangeStores_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnChangeStores.Click
        Dim sMode As String
        btnChangeStores.Enabled = False
        If lblMarkedToChangeMbx.Visible Then
            sMode = "both"
        Else
            sMode = "stores"
        End If
        RegUnReg(ListView1, "ANY", "StoreEvents/GlobalEvents", sMode)
    End Sub


    ''' <summary>
    ''' For each red mailbox row with an address in column 2, the mark at FolderURL/&lt;address&gt;
    ''' is removed and, if the row is checked, created again. Removal errors are logged only for
    ''' unchecked rows, while for checked rows only the creation result is logged. The method ends
    ''' by rebuilding the lists named by sMode.
    ''' </summary>
    Sub MarkUnMark(ByVal LV As System.Windows.Forms.ListView, ByVal sMode As String)
        Dim j As Integer, nSelectedIndex As Integer = -1
        Dim strItemDesc As String, strRes As String
        On Error Resume Next
        StartAction()

        If blnPrevUseLocalSystemAccount Then
            objComObject = CreateObject("CentralUniSent.CentralUniSent.CentralUniSentCls")
        Else
            objComObject = Nothing
        End If

        If LV.SelectedIndices.Count > 0 Then
            nSelectedIndex = LV.SelectedIndices(0)
        End If
        btnClearErrLog_Click(Nothing, EventArgs.Empty)
        With LV.Items
            For j = 0 To .Count - 1
                If .Item(j).ForeColor = Color.Red Then
                    strItemDesc = Trim(.Item(j).SubItems(2).Text)
                    If strItemDesc <> "" Then
                        If objComObject Is Nothing Then
                            strRes = RemoveMark(FolderURL & "/" & strItemDesc)
                        Else
                            strRes = CStr(objComObject.RemoveMark(FolderURL & "/" & strItemDesc))
                        End If
                        If Not .Item(j).Checked Then
                            If Len(strRes) > 2 Then
                                txtErr.Text = strRes & vbCrLf & vbCrLf & txtErr.Text
                            End If
                        Else
                            If objComObject Is Nothing Then
                                strRes = CreateMark(FolderURL & "/" & strItemDesc)
                            Else
                                strRes = CStr(objComObject.CreateMark(FolderURL & "/" & strItemDesc))
                            End If
                            If Len(strRes) > 2 Then
                                txtErr.Text = strRes & vbCrLf & vbCrLf & txtErr.Text
                            End If
                        End If
                    End If
                End If
            Next
            If nSelectedIndex > -1 And nSelectedIndex < .Count Then
                .Item(nSelectedIndex).Selected = True
            End If
        End With
        RefreshLists(sMode)
        If Not objComObject Is Nothing Then objComObject = Nothing
        EndAction()
    End Sub

    ''' <summary>
    ''' CheckAll changes rows with blnInteractive off, so the handler never counted them; the red
    ''' rows are recounted here, and the label is updated only if there are any.
    ''' </summary>
    Private Sub btnUncheckStores_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUncheckStores.Click
        Dim j As Integer, i As Integer
        Dim iLabel As Long
        CheckAll(btnUncheckStores, btnChangeStores, ListView1.Items)
        iLabel = 0
        i = InStr(lblMarkedToChangeStores.Text, ": ")
        For j = 0 To ListView1.Items.Count - 1
            If ListView1.Items.Item(j).ForeColor = Color.Red Then
                iLabel += 1
            End If
        Next
        If iLabel > 0 Then
            lblMarkedToChangeStores.Text = Mid(lblMarkedToChangeStores.Text, 1, i) & " " & CStr(iLabel)
            lblMarkedToChangeStores.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' The same recount for the mailbox list after CheckAll.
    ''' </summary>
    Private Sub btnUncheckMbx_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUncheckMbx.Click
        Dim j As Integer, i As Integer
        Dim iLabel As Long

        CheckAll(btnUncheckMbx, btnChangeMbx, ListView2.Items)
        iLabel = 0
        i = InStr(lblMarkedToChangeMbx.Text, ": ")
        For j = 0 To ListView2.Items.Count - 1
            If ListView2.Items.Item(j).ForeColor = Color.Red Then
                iLabel += 1
            End If
        Next
        If iLabel > 0 Then
            lblMarkedToChangeMbx.Text = Mid(lblMarkedToChangeMbx.Text, 1, i) & " " & CStr(iLabel)
            lblMarkedToChangeMbx.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Toggles every eligible row according to the button's caption: "Check All" checks and any
    ''' other caption unchecks. Every store row is eligible, but a mailbox row only if it is bold.
    ''' Checking needs the COM+ application and skips rows already checked or showing "Can't
    ''' enable"; each changed row turns red and enables oBtnChange.
    ''' </summary>
    Sub CheckAll(ByVal oBtnCheckAll As Button, ByVal oBtnChange As Button, _
        ByVal LI As System.Windows.Forms.ListView.ListViewItemCollection)

        Dim blnCheckAll As Boolean, nPos As Integer

        blnInteractive = False
        If oBtnCheckAll.Text = "Check All" Then
            blnCheckAll = True
            oBtnCheckAll.Text = "Uncheck All"
        Else
            blnCheckAll = False
            ' After unchecking, the caption goes back to "Check All" only while installed and, for
            ' the mailbox button, only while some store is checked, matching the rule in
            ' GetUsersWithMailboxes.
            If (btnInstall.Text = "Uninstall") AndAlso ((oBtnCheckAll.Name = "btnUncheckStores") Or _
                (ListView1.CheckedItems.Count > 0)) Then
                oBtnCheckAll.Text = "Check All"
            End If
        End If

        With LI
            For nPos = 0 To .Count - 1
                If oBtnCheckAll.Name = "btnUncheckStores" Or .Item(nPos).Font.Bold Then
                    If blnCheckAll Then
                        If Not .Item(nPos).Checked Then
                            If btnInstall.Text <> "Install" Then
                                If .Item(nPos).SubItems(1).Text <> "Can't enable" Then
                                    .Item(nPos).ForeColor = Color.Red
                                    oBtnChange.Enabled = True
                                    .Item(nPos).Checked = True
                                End If
                            End If
                        End If
                    Else
                        If .Item(nPos).Checked Then
                            .Item(nPos).ForeColor = Color.Red
                            oBtnChange.Enabled = True
                            .Item(nPos).Checked = False
                        End If
                    End If
                End If
            Next
        End With
        blnInteractive = True
    End Sub

    ''' <summary>
    ''' Saves and reloads the settings, clears the red "changed" colours and rebuilds both lists.
    ''' blnRealClick gates this handler and the other settings handlers.
    ''' </summary>
    Private Sub btnChangeSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnChangeSettings.Click
        If blnRealClick Then
            SaveSettings()
            RestoreSettings()
            txtPriority.ForeColor = Color.Black
            txtClusterName.ForeColor = Color.Black
            txtClusterName.SelectionStart = 0
            txtClusterName.SelectionLength = 0
            txtPriority.SelectionStart = 0
            txtPriority.SelectionLength = 0
            RadioButtonInteractiveUser.ForeColor = Color.Black
            RadioButtonSystemAccount.ForeColor = Color.Black
            btnChangeSettings.Enabled = False
            btnResetSettings.Enabled = btnChangeSettings.Enabled
            RefreshLists()
        End If
    End Sub

    ''' <summary>
    ''' Puts the cluster name, priority and account choice back to their stored values and clears
    ''' the red colours; the assignments here also raise those controls' own change handlers.
    ''' </summary>
    Private Sub btnResetSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnResetSettings.Click
        If blnRealClick Then
            txtClusterName.Text = sPrevtxtClusterName
            txtClusterName.ForeColor = Color.Black
            txtClusterName.SelectionStart = 0
            txtClusterName.SelectionLength = 0
            txtPriority.Text = sPrevtxtPriority
            txtPriority.ForeColor = Color.Black
            txtPriority.SelectionStart = 0
            txtPriority.SelectionLength = 0
            btnChangeSettings.Enabled = False
            btnResetSettings.Enabled = btnChangeSettings.Enabled
            txtClusterName.Refresh()
            RadioButtonSystemAccount.Checked = blnPrevUseLocalSystemAccount
            RadioButtonInteractiveUser.Checked = Not RadioButtonSystemAccount.Checked
            RadioButtonInteractiveUser.ForeColor = Color.Black
            RadioButtonSystemAccount.ForeColor = Color.Black
        End If
    End Sub

    ''' <summary>
    ''' Turns the box red while its text differs, ignoring case, from the stored value. Once
    ''' enabled, the Change button stays enabled even if the text is changed back.
    ''' </summary>
    Private Sub txtClusterName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtClusterName.TextChanged
        Dim blnChanged As Boolean
        If blnRealClick Then
            blnChanged = (StrComp(txtClusterName.Text, sPrevtxtClusterName, CompareMethod.Text) <> 0)
            btnChangeSettings.Enabled = (blnChanged Or btnChangeSettings.Enabled)
            btnResetSettings.Enabled = btnChangeSettings.Enabled
            If blnChanged Then
                txtClusterName.ForeColor = Color.Red
            Else
                txtClusterName.ForeColor = Color.Black
            End If
        End If
    End Sub


    ''' <summary>
    ''' The same rule for the priority box, compared against the stored priority.
    ''' </summary>
    Private Sub txtPriority_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtPriority.TextChanged
        Dim blnChanged As Boolean
        If blnRealClick Then
            blnChanged = (StrComp(txtPriority.Text, sPrevtxtPriority, CompareMethod.Text) <> 0)
            btnChangeSettings.Enabled = (blnChanged Or btnChangeSettings.Enabled)
            btnResetSettings.Enabled = btnChangeSettings.Enabled
            If blnChanged Then
                txtPriority.ForeColor = Color.Red
            Else
                txtPriority.ForeColor = Color.Black
            End If
        End If
    End Sub

    ''' <summary>
    ''' Keeps the two radio buttons opposite. Setting the other button fires its handler, which sets
    ''' this one to the value it already has, so no further event follows. Both buttons turn red and
    ''' the Change and Reset buttons are enabled.
    ''' </summary>
    Private Sub RadioButtonSystemAccount_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles RadioButtonSystemAccount.CheckedChanged
        If blnRealClick Then
            RadioButtonInteractiveUser.Checked = Not RadioButtonSystemAccount.Checked
            RadioButtonInteractiveUser.ForeColor = Color.Red
            RadioButtonSystemAccount.ForeColor = Color.Red
            btnChangeSettings.Enabled = True
            btnResetSettings.Enabled = btnChangeSettings.Enabled
        End If
    End Sub

    ''' <summary>
    ''' The mirror of the handler above, driven by the interactive-user button.
    ''' </summary>
    Private Sub RadioButtonInteractiveUser_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles RadioButtonInteractiveUser.CheckedChanged
        If blnRealClick Then
            RadioButtonSystemAccount.Checked = Not RadioButtonInteractiveUser.Checked
            RadioButtonInteractiveUser.ForeColor = Color.Red
            RadioButtonSystemAccount.ForeColor = Color.Red
            btnChangeSettings.Enabled = True
            btnResetSettings.Enabled = btnChangeSettings.Enabled
        End If
    End Sub

End Class
