' Moves three installer settings between InstAllForm and CentralUniSent.ini in the application
' folder: the cluster name, the event sink priority, and whether the local system account is used.
' blnRealClick is False while either routine runs and True once it finishes.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Module basSettings
	
    ''' <summary>
    ''' Trimmed text box values are written as typed, and the account choice is stored as 1 or 0.
    ''' </summary>
    Public Sub SaveSettings()

        Dim sSectionName As String
        Dim sKeyName As String
        Dim sKeyValue As String

        blnRealClick = False
        sIniFile = ThisApp.AppPath & "\CentralUniSent.ini"

        sSectionName = "CentralUniSent Cluster"
        sKeyName = "Name"
        sKeyValue = VB.Trim(InstAllForm.txtClusterName.Text)
        ProfileSaveItem(sSectionName, sKeyName, sKeyValue, sIniFile)

        sSectionName = "CentralUniSent EventSink"
        sKeyName = "Priority"
        sKeyValue = VB.Trim(InstAllForm.txtPriority.Text)
        ProfileSaveItem(sSectionName, sKeyName, sKeyValue, sIniFile)

        sSectionName = "CentralUniSent Account"
        sKeyName = "UseLocalSystemAccount"
        If InstAllForm.RadioButtonSystemAccount.Checked Then
            sKeyValue = "1"
        Else
            sKeyValue = "0"
        End If
        ProfileSaveItem(sSectionName, sKeyName, sKeyValue, sIniFile)

        blnRealClick = True

    End Sub

    ''' <summary>
    ''' Restarts the COM+ application first, then loads each key. A missing or empty key gets a
    ''' default: the short computer name for the cluster and 65535 for the priority. The loaded
    ''' values are also kept in the sPrev globals.
    ''' </summary>
    Public Sub RestoreSettings()

        Dim sSectionName As String
        Dim sKeyName As String
        Dim sKeyValue As String

        blnRealClick = False
        Call RestartComPlusApp(strAppName)
        sIniFile = ThisApp.AppPath & "\CentralUniSent.ini"


        sSectionName = "CentralUniSent Cluster"
        sKeyName = "Name"
        sKeyValue = ProfileGetItem(sSectionName, sKeyName, "", sIniFile)
        If Len(sKeyValue) < 1 Then
            sKeyValue = ShortComputerName
        End If
        InstAllForm.txtClusterName.Text = sKeyValue
        sPrevtxtClusterName = sKeyValue

        sSectionName = "CentralUniSent EventSink"
        sKeyName = "Priority"
        sKeyValue = ProfileGetItem(sSectionName, sKeyName, "", sIniFile)
        If Len(sKeyValue) < 1 Then
            sKeyValue = "65535"
        End If
        InstAllForm.txtPriority.Text = sKeyValue
        sPrevtxtPriority = sKeyValue

        sSectionName = "CentralUniSent Account"
        sKeyName = "UseLocalSystemAccount"
        sKeyValue = ProfileGetItem(sSectionName, sKeyName, "", sIniFile)
        ' Only the exact text 1 selects the system account; 0, 01 or any other value leaves it
        ' False.
        blnPrevUseLocalSystemAccount = False
        If Len(sKeyValue) > 0 Then
            If IsNumeric(sKeyValue) Then
                If sKeyValue = "1" Then
                    blnPrevUseLocalSystemAccount = True
                End If
            End If
        End If
        InstAllForm.RadioButtonSystemAccount.Checked = blnPrevUseLocalSystemAccount
        ' The interactive-user button is set to the opposite value, so exactly one of the two is
        ' checked.
        InstAllForm.RadioButtonInteractiveUser.Checked = Not (InstAllForm.RadioButtonSystemAccount.Checked)

        blnRealClick = True

    End Sub

End Module
