' Manages a COM+ application through the COMAdmin catalog: it checks whether an application with a
' given name exists, deletes one, creates one with its component DLL and service, and restarts
' one. Each routine creates its own catalog object, loads the Applications collection with
' Populate, and then walks or edits that collection, so no state passes between calls.
' AddComPlusApp calls RemoveComPlusApp to undo a creation that ended with no components. Failures
' are written, newest first, into the error box on InstAllForm, except in RestartComPlusApp, which
' passes over them.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Module basComPlus
	
	
    ''' <summary>
    ''' Returns True only when an application's name matches strAppName with case ignored; after any
    ''' catalog error it returns False and logs the error.
    ''' </summary>
    Public Function CheckComPlusAppExists(ByVal strAppName As String) As Boolean
		
		Dim objCatalog As COMAdmin.COMAdminCatalog
		Dim objCollection As COMAdmin.COMAdminCatalogCollection
        Dim objAppObject As COMAdmin.COMAdminCatalogObject
		
		objCatalog = New COMAdmin.COMAdminCatalogClass
		
        On Error GoTo HandleErrorExit
		Const sTP As String = "CheckComPlusAppExists"
        CheckComPlusAppExists = False
		
		objCollection = objCatalog.GetCollection("Applications")
		' The collection holds no entries until Populate loads them from the catalog, so this must
		' come before Count or Item.
		objCollection.Populate()
		
        Dim i As Integer
		For i = 0 To objCollection.Count() - 1
			objAppObject = objCollection.Item(i)
			If Not objAppObject Is Nothing Then
                If VB.StrComp(objAppObject.Name, strAppName, CompareMethod.Text) = 0 Then
                    CheckComPlusAppExists = True
                    Exit For
                End If
			End If
		Next 
		
' Control reaches here after the loop and also on an error; the references are released either
' way, and Err.Number is nonzero only when a failure jumped here.
HandleErrorExit: 
		objAppObject = Nothing
		objCollection = Nothing
		objCatalog = Nothing
		
		If Err.Number Then
            ' The new message goes in front of the existing text, so the newest error appears at
            ' the top of the box.
            InstAllForm.txtErr.Text = "[" & Now & "] " & sTP & " - ERROR: " & Err.Number & " " & Err.Description & vbCrLf & vbCrLf & InstAllForm.txtErr.Text
		End If
	End Function
	
	
    ''' <summary>
    ''' Deletes the first application whose name matches with case ignored, then commits with
    ''' SaveChanges; the loop exits right after Remove, so indexes that shifted after the removal
    ''' are never read.
    ''' </summary>
    Public Sub RemoveComPlusApp(ByVal strAppName As String)
		
		Dim objCatalog As COMAdmin.COMAdminCatalog
		Dim objCollection As COMAdmin.COMAdminCatalogCollection
        Dim objAppObject As COMAdmin.COMAdminCatalogObject
		
		objCatalog = New COMAdmin.COMAdminCatalogClass
		
        On Error GoTo HandleErrorExit
		Const sTP As String = "RemoveComPlusApp"
        Dim sName As String
		
		objCollection = objCatalog.GetCollection("Applications")
		objCollection.Populate()
		
		Dim i As Integer
		For i = 0 To objCollection.Count() - 1
			objAppObject = objCollection.Item(i)
			If Not objAppObject Is Nothing Then
				sName = objAppObject.Name
				objAppObject = Nothing
                If VB.StrComp(sName, strAppName, CompareMethod.Text) = 0 Then
                    objCollection.Remove(i)
                    objCollection.SaveChanges()
                    Exit For
                End If
			End If
		Next i
		
HandleErrorExit: 
		objAppObject = Nothing
		objCollection = Nothing
		objCatalog = Nothing
		
		If Err.Number Then
            InstAllForm.txtErr.Text = "[" & Now & "] " & sTP & " - ERROR: " & Err.Number & " " & Err.Description & vbCrLf & vbCrLf & InstAllForm.txtErr.Text
		End If
	End Sub
	
    ''' <summary>
    ''' Creates the application with access checks off and installs the DLL named after it from the
    ''' application folder. If the install left at least one component, the application becomes a
    ''' Windows service that starts automatically under the local system account; otherwise the
    ''' partly built application is deleted again.
    ''' </summary>
    Public Sub AddComPlusApp(ByVal strAppName As String)

        Dim objCatalog As COMAdmin.COMAdminCatalog
        Dim objCollection As COMAdmin.COMAdminCatalogCollection
        Dim objAppObject As COMAdmin.COMAdminCatalogObject
        Dim objComObject As COMAdmin.COMAdminCatalogObject
        Dim objCompCollection As COMAdmin.COMAdminCatalogCollection
        Dim sPath As String
        Dim sLogId As String
        Dim sLogDesc As String

        sLogId = ""
        sLogDesc = ""
        objCatalog = New COMAdmin.COMAdminCatalogClass

        On Error GoTo HandleErrorExit
        Const sTP As String = "AddComPlusApp"

        objCollection = objCatalog.GetCollection("Applications")
        objCollection.Populate()

        objAppObject = objCollection.Add()
        With objAppObject
            .Value("Name") = strAppName
            .Value("ApplicationAccessChecksEnabled") = False
        End With
        ' The new application is saved before InstallComponent, which refers to it by name.
        objCollection.SaveChanges()

        ' From here on, errors no longer jump to the exit, so each step runs even if an earlier
        ' one failed.
        On Error Resume Next
        sPath = ThisApp.AppPath & strAppName & ".dll"

        objCatalog.InstallComponent(strAppName, sPath, "", "")
        objCatalog.RefreshComponents()
        ' The install error is copied now so that later failures in this block cannot replace it
        ' in the log.
        If Err.Number Then
            sLogId = Err.Number
            sLogDesc = Err.Description
        End If

        ' The Components collection related to the new application's Key holds its own components.
        objCompCollection = objCollection.GetCollection("Components", objAppObject.Key)
        objCompCollection.Populate()

        ' If the collection is empty, the failing Item call under Resume Next leaves objComObject
        ' as Nothing, which leads to the removal branch.
        objComObject = objCompCollection.Item(0)
        If objComObject Is Nothing Then
            Call RemoveComPlusApp(strAppName)
        Else
            objCatalog.CreateServiceForApplication(strAppName, strAppName, "SERVICE_AUTO_START", "SERVICE_ERROR_NORMAL", "", ".\localsystem")
        End If

HandleErrorExit:
        objComObject = Nothing
        objCompCollection = Nothing
        objAppObject = Nothing
        objCollection = Nothing
        objCatalog = Nothing

        ' A kept install error takes priority; Err is checked only when none was kept.
        If Len(sLogId) < 1 Then
            If Err.Number Then
                sLogId = Err.Number
                sLogDesc = Err.Description
            End If
        End If
        If Len(sLogId) > 0 Then
            InstAllForm.txtErr.Text = "[" & Now & "] " & sTP & " - ERROR: " & sLogId & " " & sLogDesc & vbCrLf & vbCrLf & InstAllForm.txtErr.Text
        End If

    End Sub
    ''' <summary>
    ''' Shuts the named application down and starts it again if it exists; because of Resume Next,
    ''' every failure is passed over silently.
    ''' </summary>
    Public Sub RestartComPlusApp(ByVal strAppName As String)
		
		Dim objCatalog As COMAdmin.COMAdminCatalog
		Dim objCollection As COMAdmin.COMAdminCatalogCollection
        Dim objAppObject As COMAdmin.COMAdminCatalogObject
		
		objCatalog = New COMAdmin.COMAdminCatalogClass
		
        On Error Resume Next
		
		objCollection = objCatalog.GetCollection("Applications")
		objCollection.Populate()
		
		
        Dim i As Integer
        For i = 0 To objCollection.Count() - 1
			objAppObject = objCollection.Item(i)
			If Not objAppObject Is Nothing Then
                If VB.StrComp(objAppObject.Name, strAppName, CompareMethod.Text) = 0 Then
                    objCatalog.ShutdownApplication(strAppName)
                    objCatalog.StartApplication(strAppName)
                    Exit For
                End If
			End If
		Next i
		
		objAppObject = Nothing
		objCollection = Nothing
		objCatalog = Nothing
	End Sub
End Module
