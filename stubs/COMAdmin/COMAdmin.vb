' Stand-in for the COM+ catalog (COMAdmin) on a machine without COM+. The catalog is an XML file
' named by COMPLUS_CATALOG: one element a collection ("Applications", "Components"), one child
' element an object, its properties as attributes and its key in the property ID. Collection
' changes count from SaveChanges; the catalog's own calls write at once.

Public Class COMAdminCatalog
    Private Const E_OBJECT_DOES_NOT_EXIST As Integer = &H80110809
    Private Const E_FILE_NOT_FOUND As Integer = &H80070002

    Public Function GetCollection(ByVal bstrCollName As String) As COMAdminCatalogCollection
        Return New COMAdminCatalogCollection(bstrCollName, Nothing)
    End Function

    ''' <summary>Installs each public class of the DLL that carries a ProgId as a component of the application.</summary>
    Public Sub InstallComponent(ByVal bstrApplIDOrName As String, ByVal bstrDLL As String, ByVal bstrTLB As String, ByVal bstrPSDLL As String)
        ' The TLB and proxy-stub arguments are ignored. Components are taken from the ProgId
        ' attributes of the DLL's exported classes, found by reflection.
        Dim doc As XDocument = Catalog.Open()
        Dim app As XElement = Application(doc, bstrApplIDOrName)
        If Not File.Exists(bstrDLL) Then Throw New COMException("File " & bstrDLL & " not found.", E_FILE_NOT_FOUND)
        For Each t As Type In Assembly.LoadFrom(bstrDLL).GetExportedTypes()
            Dim progId As ProgIdAttribute = CType(Attribute.GetCustomAttribute(t, GetType(ProgIdAttribute)), ProgIdAttribute)
            If t.IsClass AndAlso progId IsNot Nothing Then
                Catalog.Collection(doc, "Components").Add(New XElement("Object", New XAttribute("ID", t.GUID.ToString("B")),
                    New XAttribute("ProgID", progId.Value), New XAttribute("DLL", bstrDLL), New XAttribute("ApplicationID", app.@ID)))
            End If
        Next
        Catalog.Save(doc)
    End Sub

    ''' <summary>
    ''' This does nothing here, whereas COM+ rereads the registration of the installed components.
    ''' </summary>
    Public Sub RefreshComponents()
    End Sub

    ''' <summary>
    ''' Here the arguments are only stored as attributes of the application, and no Windows service
    ''' is created as COM+ would.
    ''' </summary>
    Public Sub CreateServiceForApplication(ByVal bstrApplIDOrName As String, ByVal bstrServiceName As String, ByVal bstrStartType As String,
                                           ByVal bstrErrorControl As String, ByVal bstrDependencies As String, ByVal bstrRunAs As String)
        Dim doc As XDocument = Catalog.Open()
        Dim app As XElement = Application(doc, bstrApplIDOrName)
        app.SetAttributeValue("ServiceName", bstrServiceName)
        app.SetAttributeValue("ServiceStartType", bstrStartType)
        app.SetAttributeValue("ServiceErrorControl", bstrErrorControl)
        app.SetAttributeValue("ServiceDependencies", bstrDependencies)
        app.SetAttributeValue("ServiceRunAs", bstrRunAs)
        Catalog.Save(doc)
    End Sub

    Public Sub ShutdownApplication(ByVal bstrApplIDOrName As String)
        SetRunning(bstrApplIDOrName, False)
    End Sub

    Public Sub StartApplication(ByVal bstrApplIDOrName As String)
        SetRunning(bstrApplIDOrName, True)
    End Sub

    ''' <summary>
    ''' Only a Running attribute is written here; no server process is started or stopped, as COM+
    ''' would do.
    ''' </summary>
    Private Sub SetRunning(ByVal bstrApplIDOrName As String, ByVal blnRunning As Boolean)
        Dim doc As XDocument = Catalog.Open()
        Application(doc, bstrApplIDOrName).SetAttributeValue("Running", blnRunning)
        Catalog.Save(doc)
    End Sub

    Private Function Application(ByVal doc As XDocument, ByVal sIDOrName As String) As XElement
        Dim app As XElement = Catalog.Collection(doc, "Applications").Elements().FirstOrDefault(
            Function(e) String.Equals(e.@Name, sIDOrName, StringComparison.OrdinalIgnoreCase) OrElse e.@ID = sIDOrName)
        If app Is Nothing Then Throw New COMException("Application " & sIDOrName & " is not in the catalog.", E_OBJECT_DOES_NOT_EXIST)
        Return app
    End Function
End Class

Public Class COMAdminCatalogClass
    Inherits COMAdminCatalog
End Class

Public Class COMAdminCatalogCollection
    Private Const E_INVALIDARG As Integer = &H80070057
    Private ReadOnly mName As String
    Private ReadOnly mAppKey As String
    Private mItems As New List(Of COMAdminCatalogObject)

    Friend Sub New(ByVal sName As String, ByVal sAppKey As String)
        mName = sName
        mAppKey = sAppKey
    End Sub

    Private Function InScope(ByVal e As XElement) As Boolean
        Return mAppKey Is Nothing OrElse e.@ApplicationID = mAppKey
    End Function

    ''' <summary>The related collection, such as "Components", of this collection's object whose key is varObjectKey.</summary>
    Public Function GetCollection(ByVal bstrCollName As String, ByVal varObjectKey As Object) As COMAdminCatalogCollection
        Return New COMAdminCatalogCollection(bstrCollName, CStr(varObjectKey))
    End Function

    Public Sub Populate()
        mItems = (From e In Catalog.Collection(Catalog.Open(), mName).Elements() Where InScope(e)
                  Select New COMAdminCatalogObject(e)).ToList()
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return mItems.Count
        End Get
    End Property

    Public ReadOnly Property Item(ByVal lIndex As Integer) As COMAdminCatalogObject
        Get
            If lIndex < 0 OrElse lIndex >= mItems.Count Then Throw New COMException("No object at index " & lIndex & ".", E_INVALIDARG)
            Return mItems(lIndex)
        End Get
    End Property

    Public Function Add() As COMAdminCatalogObject
        Dim obj As New COMAdminCatalogObject(New XElement("Object", New XAttribute("ID", Guid.NewGuid().ToString("B"))))
        mItems.Add(obj)
        Return obj
    End Function

    Public Sub Remove(ByVal lIndex As Integer)
        mItems.RemoveAt(lIndex)
    End Sub

    ''' <summary>Writes this collection's objects in place of those it was populated from.</summary>
    Public Function SaveChanges() As Integer
        ' The return value here is the count of every object in the collection, not only of the
        ' changed ones as in COM+.
        Dim doc As XDocument = Catalog.Open()
        Dim coll As XElement = Catalog.Collection(doc, mName)
        coll.Elements().Where(AddressOf InScope).Remove()
        coll.Add(From obj In mItems Select New XElement(obj.Element))
        Catalog.Save(doc)
        Return mItems.Count
    End Function
End Class

Public Class COMAdminCatalogObject
    Friend ReadOnly Element As XElement

    Friend Sub New(ByVal e As XElement)
        Element = e
    End Sub

    Public Property Value(ByVal bstrPropName As String) As Object
        Get
            ' Every value comes back as a string here, and a property never set gives Nothing.
            ' COM+ returns each property with its own type.
            Return Element.Attribute(bstrPropName)?.Value
        End Get
        Set(ByVal v As Object)
            Element.SetAttributeValue(bstrPropName, v)
        End Set
    End Property

    Public ReadOnly Property Name As Object
        Get
            Return Value("Name")
        End Get
    End Property

    Public ReadOnly Property Key As Object
        Get
            Return Value("ID")
        End Get
    End Property
End Class

Friend Module Catalog
    Friend Function Open() As XDocument
        Dim sFile As String = Environment.GetEnvironmentVariable("COMPLUS_CATALOG")
        If String.IsNullOrEmpty(sFile) Then Throw New COMException("COMPLUS_CATALOG is not set.", &H80004005)
        If File.Exists(sFile) Then Return XDocument.Load(sFile)
        Return New XDocument(New XElement("Catalog"))
    End Function

    Friend Sub Save(ByVal doc As XDocument)
        doc.Save(Environment.GetEnvironmentVariable("COMPLUS_CATALOG"))
    End Sub

    Friend Function Collection(ByVal doc As XDocument, ByVal sName As String) As XElement
        If doc.Root.Element(sName) Is Nothing Then doc.Root.Add(New XElement(sName))
        Return doc.Root.Element(sName)
    End Function
End Module
