' STAND-IN: the IIS metabase, which System.DirectoryServices reaches through the IIS:// provider.
' Neither IIS nor that provider exists on this machine. This keeps each site's virtual
' directories ("IIS://<server>/W3SVC/<site no>/Root") in one XML file: $IIS_METABASE, else
' iis-metabase.xml in the user's application data folder. Only the members that the Designer's
' IISVDirManager calls are here; stubs/iis-serve.sh serves what is registered.
Imports System.Xml

Namespace System.DirectoryServices

    Public Class DirectoryEntry
        Private ReadOnly _parent As DirectoryEntry
        Private ReadOnly _path As String
        Private ReadOnly _name As String
        Private ReadOnly _schemaClassName As String
        Private ReadOnly _properties As New PropertyCollection
        Private _isApplication As Boolean

        ''' <summary>
        ''' An entry built from a path has no schema class and an empty Properties collection in
        ''' this stub. System.DirectoryServices would read both from the directory on first use.
        ''' </summary>
        Public Sub New(ByVal path As String)
            _path = path
            _name = path.Substring(path.LastIndexOf("/"c) + 1)
        End Sub

        Friend Sub New(ByVal parent As DirectoryEntry, ByVal name As String, ByVal schemaClassName As String)
            _parent = parent
            _path = parent._path & "/" & name
            _name = name
            _schemaClassName = schemaClassName
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return _name
            End Get
        End Property

        Public ReadOnly Property SchemaClassName() As String
            Get
                Return _schemaClassName
            End Get
        End Property

        Public ReadOnly Property Properties() As PropertyCollection
            Get
                Return _properties
            End Get
        End Property

        Public ReadOnly Property Children() As DirectoryEntries
            Get
                Dim list As New DirectoryEntries(Me)
                For Each el As XmlElement In SiteElement(Load(), False).SelectNodes("vdir")
                    Dim de As New DirectoryEntry(Me, el.GetAttribute("name"), el.GetAttribute("class"))
                    de._isApplication = el.GetAttribute("application") = "true"
                    For Each attr As XmlAttribute In el.Attributes
                        If Char.IsUpper(attr.Name(0)) Then de.Properties(attr.Name).Add(attr.Value)
                    Next
                    list.Items.Add(de)
                Next
                Return list
            End Get
        End Property

        ''' <summary>The file is read anew on every use, so there is nothing to refresh.</summary>
        Public Sub RefreshCache()
        End Sub

        ''' <summary>Writes a child's record; the root itself holds nothing of its own.</summary>
        Public Sub CommitChanges()
            If _parent Is Nothing Then Return
            Dim xdoc As XmlDocument = Load()
            Dim site As XmlElement = _parent.SiteElement(xdoc, True)
            Dim el As XmlElement = CType(site.SelectSingleNode(String.Format("vdir[@name='{0}']", _name)), XmlElement)
            If el Is Nothing Then el = CType(site.AppendChild(xdoc.CreateElement("vdir")), XmlElement)
            el.RemoveAll()
            el.SetAttribute("name", _name)
            el.SetAttribute("class", _schemaClassName)
            el.SetAttribute("application", _isApplication.ToString.ToLower)
            For Each key As String In _properties.Keys
                If _properties(key).Count > 0 Then el.SetAttribute(key, Convert.ToString(_properties(key)(0)))
            Next
            xdoc.Save(MetabaseFile)
        End Sub

        ''' <summary>AppCreate marks a directory as an application; Delete(class, name) removes a child.</summary>
        Public Function Invoke(ByVal methodName As String, ByVal ParamArray args() As Object) As Object
            Select Case methodName
                Case "AppCreate"
                    _isApplication = True
                Case "Delete"
                    Dim xdoc As XmlDocument = Load()
                    Dim el As XmlNode = SiteElement(xdoc, True).SelectSingleNode(String.Format("vdir[@name='{0}']", args(1)))
                    If el IsNot Nothing Then el.ParentNode.RemoveChild(el)
                    xdoc.Save(MetabaseFile)
                Case Else
                    ' Any method other than AppCreate and Delete throws here. The library's Invoke
                    ' passes every method name on to the directory object.
                    Throw New NotSupportedException(methodName)
            End Select
            Return Nothing
        End Function

        ''' <summary>
        ''' Close does nothing in this stub, whereas the library's Close releases the underlying
        ''' directory object.
        ''' </summary>
        Public Sub Close()
        End Sub

        Public Shared ReadOnly Property MetabaseFile() As String
            Get
                Dim f As String = Environment.GetEnvironmentVariable("IIS_METABASE")
                If String.IsNullOrEmpty(f) Then f = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "iis-metabase.xml")
                Return f
            End Get
        End Property

        Private Shared Function Load() As XmlDocument
            Dim xdoc As New XmlDocument
            If IO.File.Exists(MetabaseFile) Then
                xdoc.Load(MetabaseFile)
            Else
                IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(MetabaseFile))
                xdoc.LoadXml("<metabase />")
            End If
            Return xdoc
        End Function

        Private Function SiteElement(ByVal xdoc As XmlDocument, ByVal create As Boolean) As XmlElement
            For Each el As XmlElement In xdoc.DocumentElement.SelectNodes("site")
                If el.GetAttribute("path").ToLower = _path.ToLower Then Return el
            Next
            Dim site As XmlElement = xdoc.CreateElement("site")
            site.SetAttribute("path", _path)
            If create Then xdoc.DocumentElement.AppendChild(site)
            Return site
        End Function
    End Class

    Public Class DirectoryEntries
        Implements IEnumerable

        Private ReadOnly _owner As DirectoryEntry
        Friend ReadOnly Items As New ArrayList

        Friend Sub New(ByVal owner As DirectoryEntry)
            _owner = owner
        End Sub

        ''' <summary>The new entry is stored by its CommitChanges.</summary>
        Public Function Add(ByVal name As String, ByVal schemaClassName As String) As DirectoryEntry
            Return New DirectoryEntry(_owner, name, schemaClassName)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator()
        End Function
    End Class

    Public Class PropertyCollection
        Inherits Collections.Specialized.NameObjectCollectionBase

        Default Public ReadOnly Property Item(ByVal propertyName As String) As PropertyValueCollection
            Get
                If BaseGet(propertyName) Is Nothing Then BaseAdd(propertyName, New PropertyValueCollection)
                Return CType(BaseGet(propertyName), PropertyValueCollection)
            End Get
        End Property
    End Class

    Public Class PropertyValueCollection
        Inherits CollectionBase

        Public Sub Add(ByVal value As Object)
            List.Add(value)
        End Sub

        Public Sub Insert(ByVal index As Integer, ByVal value As Object)
            List.Insert(index, value)
        End Sub

        ''' <summary>Setting the first value of an empty property adds it.</summary>
        Default Public Property Item(ByVal index As Integer) As Object
            Get
                Return List(index)
            End Get
            Set(ByVal value As Object)
                If index = List.Count Then List.Add(value) Else List(index) = value
            End Set
        End Property
    End Class

End Namespace
