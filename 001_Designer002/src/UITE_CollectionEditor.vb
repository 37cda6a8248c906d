Option Strict On 
Option Explicit On 

Imports System.Windows.Forms.Design
Imports System 'For Type() in the base constructor 
Imports System.Collections 'For IList 
Imports System.Windows.Forms 'For IWindowsFormsEditorService 
Imports System.Web.UI.Design.WebControls
Imports System.Web.UI.WebControls
Imports System.Windows.Forms.VisualStyles.VisualStyleElement

Public Class UITE_CollectionEditor
  Inherits ListItemsCollectionEditor

  Private _pg As PropertyGrid


  ''' <summary>
  ''' The type given is the collection type this editor works on.
  ''' </summary>
  Public Sub New(ByVal type As System.Type)
    MyBase.New(type)
    ' nothing special required 
    ' just take a look at the base class 
  End Sub

  Protected Overrides Function SetItems(ByVal editValue As Object, ByVal value() As Object) As Object

    'Jika terdapat perubahan pada colection set project.isdirty = true
    If TypeOf Me.Context.Instance Is BaseElement Then
      With CType(Me.Context.Instance, BaseElement)
        .MyStore.MyProject.IsDirty = True 'Mark project as dirty/changes made.
      End With
    End If

    ' The base class stores the items in the collection.
    Return MyBase.SetItems(editValue, value)
  End Function

End Class
