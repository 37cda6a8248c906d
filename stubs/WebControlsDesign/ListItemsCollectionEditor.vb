' STAND-IN: System.Web.UI.Design.WebControls.ListItemsCollectionEditor, a framework class that
' Mono's System.Design does not have. Like the framework's, it is the plain CollectionEditor
' for the collection type it is given; the Designer's UITE_CollectionEditor derives from it.
Namespace System.Web.UI.Design.WebControls

    Public Class ListItemsCollectionEditor
        Inherits System.ComponentModel.Design.CollectionEditor

        Public Sub New(ByVal type As Type)
            MyBase.New(type)
        End Sub
    End Class

End Namespace
