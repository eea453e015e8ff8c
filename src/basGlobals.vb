' Holds process-wide state for the installer form routines: the fixed COM+ application name,
' previously loaded settings, a flag that is False during programmatic updates, Win32 list-view
' constants with a SendMessage import, and a column-click sort helper.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Module basGlobals
	
	Public ShortComputerName As String

    Public Const strAppName As String = "CentralUniSent"
  
	Public sPrevtxtClusterName As String
	Public sPrevtxtPriority As String

    Public blnExit As Boolean
    'Const def
	Public Const LVM_FIRST As Long = &H1000
	''' <summary>
	''' LVM_SETCOLUMNWIDTH is LVM_FIRST plus 30. A width of -1 fits the column to its contents, and
	''' -2 also fits the header text.
	''' </summary>
	Public Const LVM_SETCOLUMNWIDTH As Long = (LVM_FIRST + 30)
	Public Const LVSCW_AUTOSIZE As Long = -1
	Public Const LVSCW_AUTOSIZE_USEHEADER As Long = -2
	
    Public objComObject As Object
    Public blnPrevUseLocalSystemAccount As Boolean = False
    Public blnRealClick As Boolean
    Public sExchVersion As String
    Public Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As Long, ByVal wMsg As Long, ByVal wParam As Long, ByVal lParam As Long) As Long
	
	''' <summary>
	''' Reverses the sort order when the clicked column is already the sort column; otherwise it
	''' switches to that column in ascending order. After sorting, the clicked header gets image 1
	''' for ascending or 0 for descending, every other header gets -1 (no image), and the first
	''' selected item is scrolled into view.
	''' </summary>
	Public Sub HandleColumnClick(ByRef ColIdx As Integer, ByRef lvwColumnSorter As ListViewColumnSorter, ByVal LV As System.Windows.Forms.ListView)
		
		Dim bSelected As Boolean
		
		Dim ColObj As Object
		
		On Error Resume Next
		If ColIdx = lvwColumnSorter.SortColumn Then
			
			'Reverse the current sort direction for this column.
            If lvwColumnSorter.Order = System.Windows.Forms.SortOrder.Ascending Then
                lvwColumnSorter.Order = System.Windows.Forms.SortOrder.Descending
            Else
                lvwColumnSorter.Order = System.Windows.Forms.SortOrder.Ascending
            End If
        Else
            'Set the column number that is to be sorted; default to ascending.
            lvwColumnSorter.SortColumn = ColIdx
            lvwColumnSorter.Order = System.Windows.Forms.SortOrder.Ascending
        End If
		'Perform the sort with these new sort options.
		LV.Sort()
		
		For	Each ColObj in LV.Columns 
			If ColIdx = ColObj.DisplayIndex Then
				If lvwColumnSorter.Order = System.Windows.Forms.SortOrder.Ascending Then
					ColObj.ImageIndex = 1
				Else
					ColObj.ImageIndex = 0
				End If
				bSelected = False
				If LV.SelectedItems.Count > 0 Then
					bSelected = LV.SelectedItems.Item(0).Selected
				End If
				If bSelected Then
					LV.SelectedItems.Item(0).EnsureVisible()
				End If
			Else
				ColObj.ImageIndex = -1
			End If
		Next ColObj
	End Sub
End Module
