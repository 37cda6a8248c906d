' Provides the common behaviour of every node in a designer tree: each node declares which child
' types it accepts and how many of each, and that list drives the context menu, adding, pasting
' and validation. Menu clicks arrive in OnMenuItemClick, which routes them to add, clipboard,
' delete and reorder operations that mark the project dirty. Persistence is recursive both ways:
' Save writes a node, its attributes and its children as XML text, and CreateFromXmlNode rebuilds
' the tree from a parsed document by tag name. The store reference and the copy buffer are shared
' by all nodes, so setting either through one node affects every other.
Imports System.ComponentModel
Imports System.Web
Imports SharedLib.UtilityFunctions

''' <summary>
''' Nodes implementing this get a project-issued UID when created through AddNode(Type) or cloned,
''' and have it written to and read from the uid attribute.
''' </summary>
Public Interface IObjectWithUID
    Property UID() As String
End Interface

''' <summary>
''' Nodes implementing this have their name HTML-encoded into the name attribute on save and decoded
''' on load.
''' </summary>
Public Interface IObjectWithName
    Property Name() As String
End Interface

Public MustInherit Class BaseElement
    Inherits TreeNode
    ''' <summary>
    ''' Result of CanAccept; AddNode turns the two refusals into messages to the user.
    ''' </summary>
    Public Enum ACCEPT_STATUS
        STATUS_OK = 0
        STATUS_CANNOT = 1
        STATUS_MAX_CONSTRAING = 2
    End Enum

    ''' <summary>
    ''' These texts are both the menu captions and the values OnMenuItemClick matches on, so
    ''' changing one changes both.
    ''' </summary>
    Public Const ITEM_ADD As String = "Add"
    Public Const ITEM_COPY As String = "Copy"
    Public Const ITEM_PASTE As String = "Paste"
    Public Const ITEM_CUT As String = "Cut"
    Public Const ITEM_DELETE As String = "Delete"
    Public Const ITEM_PROPERTIES As String = "Properties"
    Public Const ITEM_UP As String = "Move Up"
    Public Const ITEM_DOWN As String = "Move Down"

    Public Const ATTRIBUTE_UID As String = "uid"
    Public Const ATTRIBUTE_NAME As String = "name"

    ''' <summary>
    ''' Shared, so the MyStore property reads and writes one value for all nodes, whichever instance
    ''' sets it.
    ''' </summary>
    Private Shared _myStore As Store
    ''' <summary>
    ''' Holds the node last copied or cut as a reference, not a copy; it is cloned only at paste
    ''' time, so edits to the source after copying show up in later pastes.
    ''' </summary>
    Private Shared _copyBuffer As BaseElement

    Private _tagName As String
    Private _isEditMenuNeeded As Boolean = False

    ''' <summary>
    ''' Each entry names an accepted child type with its minimum and maximum count; subclasses fill
    ''' it in their constructors.
    ''' </summary>
    Friend MyAcceptList As New AcceptList


    Public Property MyStore() As Store
        Get
            Return _myStore
        End Get
        Set(ByVal Value As Store)
            _myStore = Value
        End Set
    End Property

    Public Property TagName() As String
        Get
            Return _tagName
        End Get
        Set(ByVal Value As String)
            _tagName = Value
        End Set
    End Property

    Friend Property IsEditMenuNeeded() As Boolean
        Get
            Return _isEditMenuNeeded
        End Get
        Set(ByVal Value As Boolean)
            _isEditMenuNeeded = Value
        End Set
    End Property

    <Browsable(True), Category("Properties")> _
    <Description("Number of direct children")> _
    <[ReadOnly](True)> _
    Public ReadOnly Property ChildrenCount() As Integer
        Get
            Return GetNodeCount(False)
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds the menu from scratch for this node. The Add submenu gets one entry per accepted
    ''' child type, captioned with the type's full name, which OnMenuItemClick later turns back into
    ''' a type. Copy, Paste, Cut and Delete appear only when IsEditMenuNeeded is set, and Move
    ''' Up/Down only when the parent has at least two children.
    ''' </summary>
    Friend Overridable Sub UpdateContextMenu(ByRef cm As ContextMenu)
        Dim mi As MenuItem
        Dim i As Integer
        Dim msis() As MenuItem
        Dim h As New EventHandler(AddressOf OnMenuItemClick)

        cm.MenuItems.Clear()

        If MyAcceptList.Count > 0 Then
            ReDim msis(MyAcceptList.Count - 1)
            For i = 0 To MyAcceptList.Count - 1
                msis(i) = New MenuItem(MyAcceptList.Item(i).ItemType.ToString, h)
            Next
            mi = New MenuItem(ITEM_ADD, msis)
            cm.MenuItems.Add(mi)
        End If

        If _isEditMenuNeeded Then
            mi = New MenuItem(ITEM_COPY, h)
            cm.MenuItems.Add(mi)

            mi = New MenuItem(ITEM_PASTE, h)
            cm.MenuItems.Add(mi)

            mi = New MenuItem(ITEM_CUT, h)
            cm.MenuItems.Add(mi)

            mi = New MenuItem(ITEM_DELETE, h)
            cm.MenuItems.Add(mi)
        End If

        If Not Parent Is Nothing AndAlso _
        Parent.GetNodeCount(False) > 1 Then
            mi = New MenuItem(ITEM_UP, h)
            cm.MenuItems.Add(mi)

            mi = New MenuItem(ITEM_DOWN, h)
            cm.MenuItems.Add(mi)
        End If

        mi = New MenuItem(ITEM_PROPERTIES, h)
        cm.MenuItems.Add(mi)
    End Sub

    ''' <summary>
    ''' Dispatches on the clicked item's caption; a caption matching none of the constants is
    ''' treated as an Add entry only if its parent menu is captioned Add.
    ''' </summary>
    Private Sub OnMenuItemClick(ByVal sender As Object, _
                                ByVal e As EventArgs)
        Dim mi As MenuItem
        Dim bn As BaseElement

        mi = CType(sender, MenuItem)
        Select Case mi.Text
            Case BaseElement.ITEM_COPY
                ' Copy only records a reference; the clone is made when pasting.
                _copyBuffer = Me
            Case BaseElement.ITEM_CUT
                ' The delete hooks run before Remove so the parent is still reachable, and the
                ' node stays in the buffer so it can be pasted back later.
                _copyBuffer = Me
                DoBeforeDelete(Me)
                Remove()
            Case BaseElement.ITEM_PASTE
                ' With nothing copied or cut yet, there is nothing to paste.
                If _copyBuffer Is Nothing Then Exit Select
                bn = CType(_copyBuffer.Clone, BaseElement)
                If AddNode(bn) Then TreeView.SelectedNode = bn
            Case BaseElement.ITEM_DELETE
                ' Confirmation is asked only when the node has children; a leaf is deleted
                ' directly.
                If ChildrenCount = 0 OrElse _
                MsgBox("This will delete the selected node and all of its children. Continue?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    DeleteFromTree()
                End If
            Case BaseElement.ITEM_PROPERTIES
                TreeView.SelectedNode = Me
            Case BaseElement.ITEM_UP
                MoveUp()
            Case BaseElement.ITEM_DOWN
                MoveDown()
            Case Else
                If TypeOf mi.Parent Is MenuItem Then
                    If CType(mi.Parent, MenuItem).Text = BaseElement.ITEM_ADD Then
                        ' The caption is the type's full name without an assembly, and
                        ' Type.GetType resolves it back to a type.
                        Dim bn2 As BaseElement = AddNode(Type.GetType(mi.Text))
                        If bn2 IsNot Nothing Then TreeView.SelectedNode = bn2
                    End If
                End If
        End Select

        ' Reached after every branch, including Properties and an empty paste, so any menu click
        ' marks the project dirty.
        MyStore.MyProject.IsDirty = True
    End Sub

    Public Overridable Sub DeleteFromTree()
        DoBeforeDelete(Me)
        Remove()
        MyStore.MyProject.IsDirty = True
    End Sub

    ''' <summary>
    ''' Adds an existing node only if CanAccept allows it, expanding this node and selecting the new
    ''' child when it is in a shown tree; refusals are reported to the user and yield False.
    ''' </summary>
    Public Overridable Function AddNode(ByVal nde As BaseElement) As Boolean
        Select Case CanAccept(nde)
            Case ACCEPT_STATUS.STATUS_OK
                Nodes.Add(nde)
                Expand()
                If Not TreeView Is Nothing Then
                    TreeView.SelectedNode = nde
                End If
                Return True
            Case ACCEPT_STATUS.STATUS_CANNOT
                MsgBox(Me.GetType.ToString & " cannot accept items of type " & nde.GetType.ToString, MsgBoxStyle.Information)
                Return False
            Case ACCEPT_STATUS.STATUS_MAX_CONSTRAING
                MsgBox(Me.GetType.ToString & " already has the maximum number of " & nde.GetType.ToString & " children", MsgBoxStyle.Information)
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Counts existing children of exactly the same type (subclasses are counted separately)
    ''' against the entry's maximum. For example, Book allows at most one TOCItemsCollection, so
    ''' with one already present icnt is 1, 1 &gt;= 1 and the result is STATUS_MAX_CONSTRAING.
    ''' </summary>
    Public Function CanAccept(ByVal beNode As BaseElement) As ACCEPT_STATUS
        Dim ali As AcceptListItem

        ali = MyAcceptList.Item(beNode.GetType)
        If ali Is Nothing Then
            Return ACCEPT_STATUS.STATUS_CANNOT
        End If

        Dim icnt As Integer = 0
        Dim bn As BaseElement
        For Each bn In Nodes
            If bn.GetType.Equals(beNode.GetType) Then
                icnt += 1
            End If
        Next

        If icnt >= ali.OccursMax Then
            Return ACCEPT_STATUS.STATUS_MAX_CONSTRAING
        End If
        Return ACCEPT_STATUS.STATUS_OK
    End Function

    ''' <summary>
    ''' Creates the child with the type's parameterless constructor, gives it a UID before
    ''' insertion, and calls OnAddedToTree only once the node is actually in the tree.
    ''' </summary>
    Public Overridable Function AddNode(ByVal tp As Type) As BaseElement
        Dim bn As BaseElement

        bn = CType(Activator.CreateInstance(tp), BaseElement)
        If TypeOf bn Is IObjectWithUID Then
            CType(bn, IObjectWithUID).UID = MyStore.MyProject.GetUID(CType(bn, IObjectWithUID))
        End If
        ' A rejected node stays out of the tree, and Nothing is returned.
        If Not AddNode(bn) Then Return Nothing

        bn.OnAddedToTree()
        MyStore.MyProject.IsDirty = True
        Return bn
    End Function

    ''' <summary>
    ''' Hook for subclasses, called by AddNode(Type) after insertion; pasted nodes and nodes built
    ''' by CreateFromXmlNode do not go through it.
    ''' </summary>
    Public Overridable Sub OnAddedToTree()
    End Sub

#Region " Save/Load "
    ''' <summary>
    ''' Serializes this node and its subtree depth-first: opening tag with attributes, inner text,
    ''' each child's own Save output in tree order, then the closing tag and a line break.
    ''' </summary>
    Friend Function Save() As String
        Dim ss As String = "<" & TagName & SaveAttributes() & ">"
        ss &= SaveInnerText()
        Dim bn As BaseElement
        For Each bn In Nodes
            ss &= bn.Save
        Next
        ss &= "</" & TagName & ">" & vbCrLf

        Return ss
    End Function

    Friend Overridable Function SaveInnerText() As String
        Return String.Empty
    End Function

    ''' <summary>
    ''' ss starts as Nothing, which VB's &amp; treats as an empty string, so a node with neither
    ''' interface adds no attributes. Only the name is HTML-encoded here, matching the decode in
    ''' LoadAttributes.
    ''' </summary>
    Friend Overridable Function SaveAttributes() As String
        Dim ss As String

        If TypeOf Me Is IObjectWithUID Then
            ss &= SaveAttribute(ATTRIBUTE_UID, CType(Me, IObjectWithUID).UID)
        End If
        If TypeOf Me Is IObjectWithName Then
            ss &= SaveAttribute(ATTRIBUTE_NAME, HttpUtility.HtmlEncode(CType(Me, IObjectWithName).Name))
        End If

        Return ss
    End Function

    ''' <summary>
    ''' Builds a node from one XML element and recurses into its element children, adding them
    ''' straight to Nodes, so accept-list limits are not checked while loading; Validate checks them
    ''' later. Text and comment nodes are skipped by the XmlElement test.
    ''' </summary>
    Friend Shared Function CreateFromXmlNode(ByVal xn As System.Xml.XmlNode, _
                                             ByVal prj As WebProject) As BaseElement
        Dim bn As BaseElement
        Dim ss As String = xn.Name
        Select Case ss
            Case "store"
                ' The store root takes its project and display name from the project being loaded.
                bn = New Store
                CType(bn, Store).MyProject = prj
                CType(bn, Store).Name = prj.ProjectName
            Case "books"
                bn = New BooksCollection
            Case "panelSetup"
                bn = New PanelsSetupFolder
            Case "panels"
                bn = New PanelsCollection
            Case "panelLayout"
                bn = New PanelLayout
            Case "book"
                bn = New Book
            Case "tocItem"
                bn = New TOCItem
            Case "toc"
                bn = New TOCItemsCollection
            Case "doc"
                bn = New Doc
            Case "panel"
                bn = New Panel
            Case "options", "search" 'couple of old tags for backward compatibility
                ' Returning Nothing makes the caller's loop skip this element together with its
                ' contents.
                Return Nothing
            Case Else
                ' An unrecognised tag aborts the whole load rather than dropping the element.
                Throw New Exception("Unknown tag: " & ss)
        End Select

        ' A missing attribute makes the attribute indexer return Nothing and .Value throw; the
        ' project is then marked dirty so the next save rewrites the file in the current format.
        Try
            bn.LoadAttributes(xn)
        Catch ex As Exception
            prj.ParentForm.UpdateLog("WARNING: Not all attributes loaded -- upgrading to current version")
            prj.IsDirty = True
        End Try

        Try 'if an exception occurs at this point, make sure to save the project
            bn.LoadInnerText(xn)
        Catch ex As Exception
            prj.ParentForm.UpdateLog("WARNING: Not all inner text elements loaded -- upgrading to current version")
            prj.IsDirty = True
        End Try

        Dim xn2 As System.Xml.XmlNode
        For Each xn2 In xn.ChildNodes
            If TypeOf xn2 Is System.Xml.XmlElement Then
                Dim bn2 As BaseElement = CreateFromXmlNode(xn2, prj)
                If Not bn2 Is Nothing Then
                    bn.Nodes.Add(bn2)
                End If
            End If
        Next

        Return bn
    End Function

    ''' <summary>
    ''' Both attributes are required for implementing types; an absent one throws here, and
    ''' CreateFromXmlNode logs it.
    ''' </summary>
    Friend Overridable Sub LoadAttributes(ByVal xn As System.Xml.XmlNode)
        If TypeOf Me Is IObjectWithUID Then
            CType(Me, IObjectWithUID).UID = xn.Attributes(ATTRIBUTE_UID).Value
        End If
        If TypeOf Me Is IObjectWithName Then
            CType(Me, IObjectWithName).Name = HttpUtility.HtmlDecode(xn.Attributes(ATTRIBUTE_NAME).Value)
        End If
    End Sub

    ''' <summary>
    ''' Subclasses override this to read back the element content that their SaveInnerText wrote.
    ''' </summary>
    Friend Overridable Sub LoadInnerText(ByVal xn As System.Xml.XmlNode)
    End Sub
#End Region

#Region " Paste "
    ''' <summary>
    ''' MyBase.Clone copies the node and its subtree; then every writable public property, inherited
    ''' ones included, is copied by reflection. The two collection types are cloned so the copy gets
    ''' its own instance, while other values are assigned as they are, so other reference-type
    ''' properties end up shared. The UID copied by the loop is then replaced with a new one.
    ''' </summary>
    Public Overrides Function Clone() As Object
        Dim bn As BaseElement
        bn = CType(MyBase.Clone, BaseElement)

        Dim pi As System.Reflection.PropertyInfo
        For Each pi In Me.GetType.GetProperties
            If pi.CanWrite Then
                If pi.PropertyType.Equals(GetType(PanelOptionsCollection)) Then
                    pi.SetValue(bn, CType(pi.GetValue(Me, Nothing), PanelOptionsCollection).Clone, Nothing)
                ElseIf pi.PropertyType.Equals(GetType(SharedLib.SearchSetupCollection)) Then
                    pi.SetValue(bn, CType(pi.GetValue(Me, Nothing), SharedLib.SearchSetupCollection).Clone, Nothing)
                Else
                    pi.SetValue(bn, pi.GetValue(Me, Nothing), Nothing)
                End If
            End If
        Next

        If TypeOf bn Is IObjectWithUID Then
            CType(bn, IObjectWithUID).UID = MyStore.MyProject.GetUID(CType(bn, IObjectWithUID))
        End If

        Return bn
    End Function

#End Region

#Region " Validate "

''' <summary>
''' Checks this node's child counts against every accept-list entry, stopping at the first
''' violation, which it selects and reports; then validates the children depth-first and stops at
''' the first invalid one. For example, a Book with no TOCItemsCollection has icnt 0 below OccursMin
''' 1 and fails.
''' </summary>
Public Overridable Function Validate() As Boolean
        Dim ali As AcceptListItem
        For Each ali In MyAcceptList
            Dim icnt As Integer = 0
            Dim bn As BaseElement
            For Each bn In Nodes
                If bn.GetType.Equals(ali.ItemType) Then
                    icnt += 1
                End If
            Next

            If icnt < ali.OccursMin Then
                TreeView.SelectedNode = Me
                MsgBox(Me.GetType.ToString & " must have at least " & ali.OccursMin.ToString & " item(s) of type " & ali.ItemType.ToString)
                Return False
            ElseIf icnt > ali.OccursMax Then
                TreeView.SelectedNode = Me
                MsgBox(Me.GetType.ToString & " cannot have more than " & ali.OccursMax.ToString & " of type " & ali.ItemType.ToString)
                Return False
            End If
        Next

        Dim bn2 As BaseElement
        For Each bn2 In Nodes
            If Not bn2.Validate Then
                Return False
            End If
        Next
        Return True
    End Function

#End Region

#Region " Delete "

    ''' <summary>
    ''' Runs pre-order: the parent's OnDeleteChild, then the node's own OnDelete, then the same for
    ''' each descendant, all before the node leaves the tree so Parent is still set.
    ''' </summary>
    Private Sub DoBeforeDelete(ByVal se As BaseElement)
        If Not se.Parent Is Nothing Then
            CType(se.Parent, BaseElement).OnDeleteChild(se)
        End If
        se.OnDelete()

        Dim bn As BaseElement
        For Each bn In se.Nodes
            DoBeforeDelete(bn)
        Next
    End Sub

    Public Overridable Sub OnDelete()
    End Sub

    Public Overridable Sub OnDeleteChild(ByVal childToDelete As BaseElement)
    End Sub
#End Region

#Region " MoveUp/Down "

    ''' <summary>
    ''' Swaps with the previous sibling, removing the higher index first so the lower one still
    ''' points at the right node: with this node at 3 and the previous at 2, RemoveAt(3),
    ''' RemoveAt(2), Insert(2, this), Insert(3, previous).
    ''' </summary>
    Friend Sub MoveUp()
        Dim iOldIndex As Integer = Index
        Dim beParent As BaseElement = CType(Parent, BaseElement)
        Dim beThis As BaseElement = Me
        Dim bePrev As BaseElement = CType(PrevNode, BaseElement)

        If bePrev Is Nothing Then
            Exit Sub
        End If

        Dim iNewIndex As Integer = bePrev.Index

        beParent.Nodes.RemoveAt(iOldIndex)
        beParent.Nodes.RemoveAt(iNewIndex)
        beParent.Nodes.Insert(iNewIndex, beThis)
        beParent.Nodes.Insert(iOldIndex, bePrev)

        beThis.TreeView.SelectedNode = beThis
        beThis.MyStore.MyProject.IsDirty = True
    End Sub

    ''' <summary>
    ''' Mirror of MoveUp: with this node at 2 and the next at 3, the next is removed first (index
    ''' 3), then this node (index 2), and they are reinserted as next at 2 and this at 3.
    ''' </summary>
    Friend Sub MoveDown()
        Dim beThis As BaseElement = Me
        Dim iOldIndex As Integer = beThis.Index
        Dim beParent As BaseElement = CType(Parent, BaseElement)
        Dim beNext As BaseElement = CType(beThis.NextNode, BaseElement)

        If beNext Is Nothing Then
            Exit Sub
        End If

        Dim iNewIndex As Integer = beNext.Index

        beParent.Nodes.RemoveAt(iNewIndex)
        beParent.Nodes.RemoveAt(iOldIndex)
        beParent.Nodes.Insert(iOldIndex, beNext)
        beParent.Nodes.Insert(iNewIndex, beThis)

        beThis.TreeView.SelectedNode = beThis
        beThis.MyStore.MyProject.IsDirty = True
    End Sub
#End Region

End Class
