' Creates, checks and deletes store event registration items and a folder-level mark property
' through ADO Record objects over the ExOLEDB provider. Each function opens a Connection on the
' folder URL. It then opens a Record either on that folder or on FolderURL/SubFolderName/itemName,
' and falls into a shared cleanup label that closes the record before the connection. No error
' leaves these functions. Each returns a string instead: "1" for success or a positive answer, "0"
' for certain negative outcomes, or a timestamped message naming the function, URL, error number
' and description.
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic


Module Items
    ''' <summary>
    ''' Writes a hidden event registration item whose event method, sink class, match scope,
    ''' criteria and priority are taken verbatim from the arguments. It returns "1" on success,
    ''' otherwise the error message.
    ''' </summary>
    Public Function CreateRegItem(ByVal FolderURL As String, ByVal SubFolderName As String, ByVal itemName As String, ByVal EventMethod As String, ByVal SinkClass As String, ByVal MatchScope As String, ByVal Criteria As String, ByVal Priority As String) As String

        Dim objCN As New ADODB.Connection

        Dim rec As New ADODB.Record
        Dim strURL As String
        Dim nTrans As Integer
        On Error GoTo CleanUp

        CreateRegItem = "-1"

        strURL = FolderURL
        objCN.Provider = "ExOLEDB.DataSource"
        objCN.Open(strURL)
        ' The item URL is built only after the connection opens. If Open fails, the error message
        ' carries just FolderURL; otherwise it carries FolderURL/SubFolderName/itemName.
        strURL = strURL & "/" & SubFolderName
        strURL = strURL & "/" & itemName

        ' The item is written inside a transaction. An error jumps straight to CleanUp, past
        ' CommitTrans, where the transaction is rolled back.
        nTrans = objCN.BeginTrans()
        ' The create options replace any existing item at the URL and make it a plain item rather
        ' than a folder, so calling this twice with the same name overwrites instead of failing.
        rec.Open(strURL, objCN, ADODB.ConnectModeEnum.adModeReadWrite, ADODB.RecordCreateOptionsEnum.adCreateOverwrite Or ADODB.RecordCreateOptionsEnum.adCreateNonCollection)


        With rec.Fields
            .Item("DAV:contentclass").Value = "urn:content-class:storeeventreg"
            .Item("http://schemas.microsoft.com/exchange/events/EventMethod").Value = EventMethod
            .Item("http://schemas.microsoft.com/exchange/events/SinkClass").Value = SinkClass
            .Item("http://schemas.microsoft.com/exchange/events/MatchScope").Value = MatchScope
            .Item("http://schemas.microsoft.com/exchange/events/criteria").Value = Criteria
            .Item("http://schemas.microsoft.com/exchange/events/priority").Value = Priority
            ' Marks the registration item hidden; the Update call below writes all these fields in
            ' one step.
            .Item("DAV:ishidden").Value = True
            .Update()
        End With

        rec.Close()
        objCN.CommitTrans()

CleanUp:

        ' Reached both on success and on error, so the record state is checked first: an error
        ' raised before or during rec.Open leaves it closed.
        If Not rec Is Nothing Then
            If rec.State <> ADODB.ObjectStateEnum.adStateClosed Then
                rec.Close()
            End If
            rec = Nothing
        End If

        If Not objCN Is Nothing Then
            If objCN.State <> ADODB.ObjectStateEnum.adStateClosed Then
                ' BeginTrans returns the nesting level, so nTrans is still 0 when the failure came
                ' before the transaction began and there is nothing to roll back.
                If Err.Number <> 0 And nTrans > 0 Then objCN.RollbackTrans()
                objCN.Close()
            End If
            objCN = Nothing
        End If
        If Err.Number = 0 Then
            Return "1"
        Else
            Return "[" & Now & "] CreateRegItem " & strURL & " - " & "ERROR: " & Err.Number & " " & Err.Description
        End If

    End Function



    ''' <summary>
    ''' Sets the mark property on the folder itself to "Enabled", the value CheckMarkExists looks
    ''' for. It returns "1" or the error message.
    ''' </summary>
    Public Function CreateMark(ByVal FolderURL As String) As String
        Dim objCN As New ADODB.Connection
        Dim rec As New ADODB.Record

        On Error GoTo Error_Handler
        CreateMark = "-1"
        objCN.Provider = "ExOLEDB.DataSource"
        objCN.Open(FolderURL)

        ' The connection opened above is passed as the record's active connection, so it must be
        ' open before this call.
        rec.Open(FolderURL, objCN, ADODB.ConnectModeEnum.adModeReadWrite)
        With rec.Fields
            .Item("Garnovo:CentralUniSent").Value = "Enabled"
            .Update()
        End With
        rec.Close()



Error_Handler:
        If Not rec Is Nothing Then
            If rec.State <> ADODB.ObjectStateEnum.adStateClosed Then
                rec.Close()
            End If
            rec = Nothing
        End If

        If Not objCN Is Nothing Then
            If objCN.State <> ADODB.ObjectStateEnum.adStateClosed Then
                objCN.Close()
            End If
            objCN = Nothing
        End If

        If Err.Number = 0 Then
            Return "1"
        Else
            Return "[" & Now & "] CreateMark " & FolderURL & " - " & "ERROR: " & Err.Number & " " & Err.Description
        End If
    End Function

    ''' <summary>
    ''' Removes the mark property from the folder. Deleting the field alone does not persist; the
    ''' Update after it writes the change back.
    ''' </summary>
    Public Function RemoveMark(ByVal FolderURL As String) As String
        Dim objCN As New ADODB.Connection
        Dim rec As New ADODB.Record


        On Error GoTo Error_Handler
        RemoveMark = "-1"
        objCN.Provider = "ExOLEDB.DataSource"
        objCN.Open(FolderURL)

        rec.Open(FolderURL, objCN, ADODB.ConnectModeEnum.adModeReadWrite)
        With rec.Fields
            .Delete("Garnovo:CentralUniSent")
            .Update()
        End With
        rec.Close()

Error_Handler:
        If Not rec Is Nothing Then
            If rec.State <> ADODB.ObjectStateEnum.adStateClosed Then
                rec.Close()
            End If
            rec = Nothing
        End If

        If Not objCN Is Nothing Then
            If objCN.State <> ADODB.ObjectStateEnum.adStateClosed Then
                objCN.Close()
            End If
            objCN = Nothing
        End If

        If Err.Number = 0 Then
            Return "1"
        Else
            Return "[" & Now & "] RemoveMark " & FolderURL & " - " & "ERROR: " & Err.Number & " " & Err.Description
        End If

    End Function


    ''' <summary>
    ''' Deletes the registration item at sParentUrl/SubFolderName/sName and returns "1" on success.
    ''' </summary>
    Public Function RemoveRegItem(ByVal sParentUrl As String, ByVal SubFolderName As String, ByVal sName As String) As String
        Dim objCN As New ADODB.Connection

        Dim rec As New ADODB.Record

        On Error GoTo CleanUp
        RemoveRegItem = "-1"
        Dim strURL As String = sParentUrl
        objCN.Provider = "ExOLEDB.DataSource"
        objCN.Open(strURL)

        strURL = strURL & "/" & SubFolderName
        strURL = strURL & "/" & sName

        rec.Open(strURL, objCN, ADODB.ConnectModeEnum.adModeReadWrite)

        ' DeleteRecord removes the item from the store, so the cleanup below usually finds nothing
        ' left open to close.
        rec.DeleteRecord()

        RemoveRegItem = "1"

CleanUp:
        If Not rec Is Nothing Then
            If rec.State <> ADODB.ObjectStateEnum.adStateClosed Then
                rec.Close()
            End If
            rec = Nothing
        End If

        If Not objCN Is Nothing Then
            If objCN.State <> ADODB.ObjectStateEnum.adStateClosed Then
                objCN.Close()
            End If
            objCN = Nothing
        End If


        If Err.Number <> 0 Then
            ' This single error number gives "0" instead of an error string. Every other error,
            ' including a failure to open the connection, produces the timestamped message.
            If Err.Number = -2147217895 Then
                RemoveRegItem = "0"
            Else
                RemoveRegItem = "[" & Now & "] RemoveRegItem " & strURL & " - " & "ERROR: " & Err.Number & " " & Err.Description
            End If
        End If

    End Function

    ''' <summary>
    ''' Reports "1" when the folder's mark property holds "enabled" in any letter case, "0" when the
    ''' folder opened but the value differs or is empty, and the error message when anything raises
    ''' an error.
    ''' </summary>
    Public Function CheckMarkExists(ByVal sParentUrl As String) As String
        Dim objCN As New ADODB.Connection
        Dim rec As New ADODB.Record


        Dim vtValue As Object
        Dim field As ADODB.Field
        Dim sMarkValue As String = ""
        On Error GoTo CleanUp

        CheckMarkExists = "-1"

        objCN.Provider = "ExOLEDB.DataSource"
        objCN.Open(sParentUrl)

        rec.Open(sParentUrl, objCN, ADODB.ConnectModeEnum.adModeRead)


        ' "0" is set only after the folder has opened, so a failed open goes straight to cleanup,
        ' where the error branch replaces the "-1" with the message.
        CheckMarkExists = "0"
        If rec.Fields.Count > 0 Then


            field = rec.Fields("Garnovo:CentralUniSent")
            If Not field Is Nothing Then
                vtValue = field.Value
                If Not vtValue Is Nothing Then
                    sMarkValue = vtValue.ToString()


                    ' vbTextCompare makes the test ignore case, so the "Enabled" written by
                    ' CreateMark matches: StrComp("enabled", "Enabled", vbTextCompare) returns 0
                    ' and the result becomes "1".
                    If StrComp("enabled", sMarkValue, vbTextCompare) = 0 Then
                        CheckMarkExists = "1"
                    End If
                End If

                field = Nothing
            End If
        End If ' fields.count>0

CleanUp:


        If Not rec Is Nothing Then
            If rec.State <> ADODB.ObjectStateEnum.adStateClosed Then
                rec.Close()
            End If
            rec = Nothing
        End If

        If Not objCN Is Nothing Then
            If objCN.State <> ADODB.ObjectStateEnum.adStateClosed Then
                objCN.Close()
            End If
            objCN = Nothing
        End If

        If Err.Number <> 0 Then

            CheckMarkExists = "[" & Now & "] CheckMarkExists " & sParentUrl & " - " & "ERROR: " & Err.Number & " " & Err.Description
        End If
    End Function
    ''' <summary>
    ''' Tests whether the registration item exists only by trying to open it read-only: reaching the
    ''' line that sets "1" means the open succeeded.
    ''' </summary>
    Public Function CheckRegItemExists(ByVal sParentUrl As String, ByVal SubFolderName As String, ByVal sName As String) As String

        Dim objCN As New ADODB.Connection
        Dim rec As New ADODB.Record

        On Error GoTo CleanUp

        CheckRegItemExists = "-1"
        Dim strURL As String = sParentUrl
        objCN.Provider = "ExOLEDB.DataSource"
        objCN.Open(strURL)

        Dim sItemURL As String = strURL & "/" & SubFolderName & "/" & sName
        ' If the connection open above fails, sItemURL has not been assigned yet, so an error
        ' message built from it carries no URL.
        rec.Open(sItemURL, objCN, ADODB.ConnectModeEnum.adModeRead)

        CheckRegItemExists = "1"

CleanUp:

        If Not rec Is Nothing Then
            If rec.State <> ADODB.ObjectStateEnum.adStateClosed Then
                rec.Close()
            End If
            rec = Nothing
        End If

        If Not objCN Is Nothing Then
            If objCN.State <> ADODB.ObjectStateEnum.adStateClosed Then
                objCN.Close()
            End If
            objCN = Nothing
        End If

        If Err.Number <> 0 Then
            ' As in RemoveRegItem, this one error number is reported as "0" rather than as an
            ' error string.
            If Err.Number = -2147217895 Then
                CheckRegItemExists = "0"

            Else
                CheckRegItemExists = "[" & Now & "] CheckRegItemExists " & sItemURL & " - " & "ERROR: " & Err.Number & " " & Err.Description
            End If
        End If


        Return CheckRegItemExists

    End Function
End Module
