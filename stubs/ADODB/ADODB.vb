' Stand-in for ADO (ADODB) on a machine without COM. It serves the two providers the setup
' program uses: "ExOLEDB.DataSource", the mail store kept as folders and property files below
' EXCHANGE_STORE (Store.vb), and "adsDSOobject", the directory read from the LDIF file named by
' ADS_DIRECTORY (Query.vb). Errors are COMExceptions whose HRESULT the callers read as Err.Number.

Public Enum ConnectModeEnum
    adModeUnknown = 0
    adModeRead = 1
    adModeReadWrite = 3
End Enum

Public Enum RecordCreateOptionsEnum
    adCreateNonCollection = 0
    adCreateOverwrite = &H4000000
    adFailIfNotExists = -1
End Enum

Public Enum RecordOpenOptionsEnum
    adDelayFetchFields = &H8000
    adOpenRecordUnspecified = -1
End Enum

Public Enum ObjectStateEnum
    adStateClosed = 0
    adStateOpen = 1
End Enum

<ProgId("ADODB.Connection")>
Public Class Connection
    Private mState As Integer
    ' Work done inside BeginTrans waits here until CommitTrans; RollbackTrans drops it.
    Private mPending As List(Of Action)

    Public Property Provider As String = ""
    Public Property ConnectionString As String = ""

    Public ReadOnly Property State As Integer
        Get
            Return mState
        End Get
    End Property

    Friend ReadOnly Property IsStore As Boolean
        Get
            Return Provider.IndexOf("exoledb", StringComparison.OrdinalIgnoreCase) >= 0
        End Get
    End Property

    ''' <summary>A store connection opens on a folder URL and fails where that folder doesn't exist.</summary>
    Public Sub Open(Optional ByVal ConnectionString As String = "")
        If ConnectionString <> "" Then Me.ConnectionString = ConnectionString
        If IsStore AndAlso Not IO.Directory.Exists(Store.PathOf(Me.ConnectionString)) Then
            Throw New COMException("The store folder " & Me.ConnectionString & " does not exist.", Store.PathNotFound)
        End If
        mState = ObjectStateEnum.adStateOpen
    End Sub

    Public Sub Close()
        mPending = Nothing
        mState = ObjectStateEnum.adStateClosed
    End Sub

    Public Function BeginTrans() As Integer
        mPending = New List(Of Action)
        Return 1
    End Function

    Public Sub CommitTrans()
        Dim pending As List(Of Action) = mPending
        mPending = Nothing
        If pending IsNot Nothing Then pending.ForEach(Sub(work) work())
    End Sub

    Public Sub RollbackTrans()
        mPending = Nothing
    End Sub

    Friend Sub Apply(ByVal work As Action)
        If mPending Is Nothing Then work() Else mPending.Add(work)
    End Sub
End Class

''' <summary>An item or folder of the mail store, opened by its URL.</summary>
Public Class Record
    Private mConn As Connection
    Private mPath As String
    Private mFields As Fields
    Private mState As Integer

    ''' <summary>
    ''' Mode and Options are ignored here. Only the adCreateOverwrite bit creates a record, so
    ''' adCreateNonCollection on its own fails on a missing item, whereas ADO creates a new simple
    ''' record for it.
    ''' </summary>
    Public Sub Open(ByVal Source As Object, ByVal ActiveConnection As Object, Optional ByVal Mode As ConnectModeEnum = ConnectModeEnum.adModeUnknown,
                    Optional ByVal CreateOptions As RecordCreateOptionsEnum = RecordCreateOptionsEnum.adFailIfNotExists,
                    Optional ByVal Options As RecordOpenOptionsEnum = RecordOpenOptionsEnum.adOpenRecordUnspecified)
        Dim url As String = CStr(Source)
        Dim blnCreate As Boolean = CreateOptions <> RecordCreateOptionsEnum.adFailIfNotExists AndAlso
            (CreateOptions And RecordCreateOptionsEnum.adCreateOverwrite) <> 0
        mConn = CType(ActiveConnection, Connection)
        mPath = Store.PathOf(url)
        If blnCreate AndAlso IO.Directory.Exists(IO.Path.GetDirectoryName(mPath)) Then
            mFields = New Fields(New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase), Me)
            Save()
        ElseIf Not blnCreate AndAlso (IO.File.Exists(mPath) OrElse IO.Directory.Exists(mPath)) Then
            mFields = New Fields(Store.ReadProps(url, mPath), Me)
        Else
            Throw New COMException("Object " & url & " was not found.", Store.ObjectNotFound)
        End If
        mState = ObjectStateEnum.adStateOpen
    End Sub

    Public ReadOnly Property Fields As Fields
        Get
            Return mFields
        End Get
    End Property

    Public ReadOnly Property State As Integer
        Get
            Return mState
        End Get
    End Property

    Public Sub Close()
        mState = ObjectStateEnum.adStateClosed
    End Sub

    Public Sub DeleteRecord(Optional ByVal Source As String = "")
        Dim sPath As String = If(Source = "", mPath, Store.PathOf(Source))
        mConn.Apply(Sub()
                        If IO.Directory.Exists(sPath) Then IO.Directory.Delete(sPath, True) Else IO.File.Delete(sPath)
                    End Sub)
    End Sub

    Friend Sub Save()
        Dim sPath As String = mPath
        Dim props As New Dictionary(Of String, Object)(mFields.Values, StringComparer.OrdinalIgnoreCase)
        mConn.Apply(Sub() Store.WriteProps(sPath, props))
    End Sub
End Class

''' <summary>The rows a query found: directory entries or store items.</summary>
Public Class Recordset
    Private mRows As New List(Of Dictionary(Of String, Object))
    Private mPos As Integer
    Private mState As Integer

    Public Sub New()
    End Sub

    Friend Sub New(ByVal rows As List(Of Dictionary(Of String, Object)))
        mRows = rows
        mState = ObjectStateEnum.adStateOpen
    End Sub

    Public Sub Open(ByVal Source As Object, ByVal ActiveConnection As Object)
        mRows = Query.Run(CStr(Source), CType(ActiveConnection, Connection))
        mPos = 0
        mState = ObjectStateEnum.adStateOpen
    End Sub

    Public ReadOnly Property EOF As Boolean
        Get
            Return mPos >= mRows.Count
        End Get
    End Property

    ''' <summary>
    ''' This gives the row count for every query, unlike ADO, which gives -1 for a cursor that
    ''' cannot report its count, such as the default forward-only one.
    ''' </summary>
    Public ReadOnly Property RecordCount As Integer
        Get
            Return mRows.Count
        End Get
    End Property

    Public ReadOnly Property State As Integer
        Get
            Return mState
        End Get
    End Property

    Public ReadOnly Property Fields As Fields
        Get
            If EOF Then Throw New COMException("Either BOF or EOF is True.", &H800A0BCD)
            Return New Fields(mRows(mPos), Nothing)
        End Get
    End Property

    Public Sub MoveNext()
        ' Here this only moves further past the end, unlike ADO, which raises an error when
        ' MoveNext is called while EOF is already True.
        mPos += 1
    End Sub

    Public Sub Close()
        mState = ObjectStateEnum.adStateClosed
    End Sub
End Class

<ProgId("ADODB.Command")>
Public Class Command
    Public Property ActiveConnection As Object
    Public Property CommandText As String = ""
    Public ReadOnly Property Properties As New Properties

    Public Function Execute() As Recordset
        ' Properties is never read here, so settings such as a search scope or a page size change
        ' nothing, whereas ADO hands them to the provider.
        Return New Recordset(Query.Run(CommandText, CType(ActiveConnection, Connection)))
    End Function
End Class

''' <summary>Properties by name. An absent one is handed out empty, and setting its Value adds it.</summary>
Public Class Fields
    Friend ReadOnly Values As Dictionary(Of String, Object)
    Private ReadOnly mOwner As Record

    Friend Sub New(ByVal values As Dictionary(Of String, Object), ByVal owner As Record)
        Me.Values = values
        mOwner = owner
    End Sub

    Default Public ReadOnly Property Item(ByVal Index As Object) As Field
        Get
            Return New Field(Me, CStr(Index))
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return Values.Count
        End Get
    End Property

    Public Sub Update()
        mOwner.Save()
    End Sub

    Public Sub Delete(ByVal Index As Object)
        Values.Remove(CStr(Index))
    End Sub
End Class

Public Class Properties
    Inherits Fields

    Public Sub New()
        MyBase.New(New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase), Nothing)
    End Sub
End Class

Public Class Field
    Private ReadOnly mFields As Fields
    Private ReadOnly mName As String

    Friend Sub New(ByVal fields As Fields, ByVal name As String)
        mFields = fields
        mName = name
    End Sub

    Public Property Value As Object
        Get
            Dim v As Object = Nothing
            mFields.Values.TryGetValue(mName, v)
            Return v
        End Get
        Set(ByVal v As Object)
            mFields.Values(mName) = v
        End Set
    End Property
End Class
