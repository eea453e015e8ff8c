''' <summary>
''' The COM+ component created by its ProgId when the system account is selected: each member hands
''' on to the function of the same name in Items.
''' </summary>
<System.Runtime.InteropServices.ProgId("CentralUniSent.CentralUniSent.CentralUniSentCls")>
Public Class CentralUniSentCls
    Public Function CheckRegItemExists(ByVal sParentUrl As String, ByVal SubFolderName As String, ByVal sName As String) As String
        Return Items.CheckRegItemExists(sParentUrl, SubFolderName, sName)
    End Function

    Public Function RemoveRegItem(ByVal sParentUrl As String, ByVal SubFolderName As String, ByVal sName As String) As String
        Return Items.RemoveRegItem(sParentUrl, SubFolderName, sName)
    End Function

    Public Function CreateRegItem(ByVal FolderURL As String, ByVal SubFolderName As String, ByVal itemName As String, ByVal EventMethod As String, ByVal SinkClass As String, ByVal MatchScope As String, ByVal Criteria As String, ByVal Priority As String) As String
        Return Items.CreateRegItem(FolderURL, SubFolderName, itemName, EventMethod, SinkClass, MatchScope, Criteria, Priority)
    End Function

    Public Function CheckMarkExists(ByVal sParentUrl As String) As String
        Return Items.CheckMarkExists(sParentUrl)
    End Function

    Public Function RemoveMark(ByVal FolderURL As String) As String
        Return Items.RemoveMark(FolderURL)
    End Function

    Public Function CreateMark(ByVal FolderURL As String) As String
        Return Items.CreateMark(FolderURL)
    End Function
End Class
