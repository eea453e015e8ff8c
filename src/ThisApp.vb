''' <summary>
''' Exposes the running executable's file name, folder and file version as shared read-only values,
''' computed once from the executing assembly's location. The initializers run in declaration order,
''' so mAppPath can use mPath and mExeName: cutting the name's length off the path turns
''' C:\App\Tool.exe into C:\App\.
''' </summary>
Public Class ThisApp
    Private Shared mExeName As String = Dir(System.Reflection.Assembly.GetExecutingAssembly.Location, FileAttribute.Normal)
    Private Shared mPath As String = System.Reflection.Assembly.GetExecutingAssembly.Location
    Private Shared mAppPath As String = System.IO.Path.GetFullPath(Microsoft.VisualBasic.Left(mPath, Len(mPath) - Len(mExeName)))
    Private Shared mExeVersion As String = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileVersion
    Public Shared ReadOnly Property AppPath() As String
        Get
            Return mAppPath
        End Get
    End Property
    Public Shared ReadOnly Property ExeName() As String
        Get
            Return mExeName
        End Get
    End Property
    Public Shared ReadOnly Property ExeVersion() As String
        Get
            Return mExeVersion
        End Get
    End Property
End Class
