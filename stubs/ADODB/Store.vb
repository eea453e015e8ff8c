' Part of the ADODB stand-in: the mail store of the "ExOLEDB.DataSource" provider. A URL's path,
' host left out, is a path below the folder named by EXCHANGE_STORE; a mailbox named by its e-mail
' address is kept under the part before '@'. Folders are folders; an item is a file of properties,
' one "name<TAB>value" a line, and a folder keeps its own properties in the file .properties.

Friend Module Store
    Friend Const ObjectNotFound As Integer = &H80040E19
    Friend Const PathNotFound As Integer = &H80070003
    Private Const FolderFile As String = ".properties"
    Private ReadOnly Computed As String() = {"DAV:href", "DAV:displayname", "DAV:isfolder"}

    Friend Function PathOf(ByVal url As String) As String
        Dim root As String = Environment.GetEnvironmentVariable("EXCHANGE_STORE")
        If String.IsNullOrEmpty(root) Then Throw New COMException("EXCHANGE_STORE is not set.", PathNotFound)
        Dim i As Integer = url.IndexOf("://")
        If i >= 0 Then
            url = url.Substring(i + 3)
            url = If(url.Contains("/"), url.Substring(url.IndexOf("/"c)), "")
        End If
        Dim parts = From part In url.Split("/"c) Where part <> ""
                    Select If(part.Contains("@"), part.Substring(0, part.IndexOf("@"c)), part)
        Return Path.Combine(root, String.Join("/", parts))
    End Function

    ''' <summary>The stored properties of an item or folder, with its URL, name and kind.</summary>
    Friend Function ReadProps(ByVal url As String, ByVal sPath As String) As Dictionary(Of String, Object)
        Dim props As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Dim blnFolder As Boolean = Directory.Exists(sPath)
        Dim sFile As String = If(blnFolder, Path.Combine(sPath, FolderFile), sPath)
        If File.Exists(sFile) Then
            For Each line As String In File.ReadAllLines(sFile)
                Dim i As Integer = line.IndexOf(vbTab)
                If i > 0 Then props(line.Substring(0, i)) = line.Substring(i + 1)
            Next
        End If
        props("DAV:href") = url
        props("DAV:displayname") = Path.GetFileName(sPath)
        props("DAV:isfolder") = blnFolder
        Return props
    End Function

    Friend Sub WriteProps(ByVal sPath As String, ByVal props As Dictionary(Of String, Object))
        Dim sFile As String = If(Directory.Exists(sPath), Path.Combine(sPath, FolderFile), sPath)
        File.WriteAllLines(sFile, From kv In props Where Not Computed.Contains(kv.Key, StringComparer.OrdinalIgnoreCase)
                                  Select kv.Key & vbTab & CStr(kv.Value))
    End Sub

    ''' <summary>The items and folders directly inside the folder at url.</summary>
    Friend Function Children(ByVal url As String) As IEnumerable(Of Dictionary(Of String, Object))
        Return From entry In Directory.GetFileSystemEntries(PathOf(url))
               Where Path.GetFileName(entry) <> FolderFile
               Select ReadProps(url & "/" & Path.GetFileName(entry), entry)
    End Function
End Module
