' Wraps the Win32 private profile calls to read, write and delete keys and sections of an INI file
' whose path each caller passes in.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Module basIniFile
	
	Public sIniFile As String
	
    Private Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpSectionName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nBuffSize As Integer, ByVal lpFileName As String) As Integer
	Private Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpSectionName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Long
	
    ''' <summary>
    ''' Reads into a buffer of 2048 spaces. The API returns the number of characters copied, so Left
    ''' keeps only those: a value of abc returns a count of 3 and gives abc. A missing key falls
    ''' back to sDefValue, a count of zero gives an empty string, and longer values are cut to fit
    ''' the buffer.
    ''' </summary>
    Public Function ProfileGetItem(ByVal sSection As String, ByVal sKeyName As String, ByVal sDefValue As String, ByVal sIniFile As String) As String

        Dim sState As String
        Dim nCount As Long
        Dim nLen As Long

        sState = VB.Space(2048)
        nLen = Len(sState)

        nCount = GetPrivateProfileString(sSection, sKeyName, sDefValue, sState, nLen, sIniFile)

        If nCount > 0 Then
            ProfileGetItem = VB.Left(sState, nCount)
        Else
            ProfileGetItem = ""
        End If

    End Function 'ProfileGetItem
	
	
	Public Sub ProfileSaveItem(ByVal sSection As String, ByVal sKeyName As String, ByVal sValue As String, ByVal sIniFile As String)
		'save item
        WritePrivateProfileString(sSection, sKeyName, sValue, sIniFile)
	End Sub
	''' <summary>
	''' Passing a null string as the value makes the API delete the key.
	''' </summary>
	Public Sub ProfileDeleteItem(ByVal sSection As String, ByVal sKeyName As String, ByVal sIniFile As String)
		'delete item
        WritePrivateProfileString(sSection, sKeyName, vbNullString, sIniFile)
	End Sub
	
	''' <summary>
	''' A null key name makes the API delete the whole section.
	''' </summary>
	Public Sub ProfileDeleteSection(ByVal sSection As String, ByVal sIniFile As String)
		'delete section
        WritePrivateProfileString(sSection, vbNullString, vbNullString, sIniFile)
	End Sub
End Module
