' Creates, finds and deletes IIS virtual directories under one web site's root through the IIS
' ADSI provider in System.DirectoryServices. The constructor binds a single root entry, and each
' method refreshes that entry before using it. Delete calls Find to locate the child before
' removing it.
Option Explicit On 
Option Strict On

Imports System.DirectoryServices

Public Class IISVDirManager

  Private _IISAdmin As DirectoryEntry


  Public Sub New(ByVal serverName As String, ByVal webSiteNo As String)
    _IISAdmin = New DirectoryEntry("IIS://" & serverName & "/W3SVC/" & webSiteNo & "/Root")
  End Sub

  Public Function Create(ByVal vdName As String, ByVal vdPath As String, ByVal defASPXFile As String) As Boolean

    _IISAdmin.RefreshCache()
    Dim newVirtualDir As DirectoryEntry = _IISAdmin.Children.Add(vdName, "IIsWebVirtualDir")
    newVirtualDir.Properties("Path").Insert(0, vdPath)
    newVirtualDir.Properties("EnableDefaultDoc").Item(0) = True
    newVirtualDir.Properties("DefaultDoc").Insert(0, defASPXFile)

    newVirtualDir.CommitChanges()
    _IISAdmin.CommitChanges()

    ' The new directory is committed before AppCreate is invoked, which turns it into an
    ' application, and then it is committed again.
    newVirtualDir.Invoke("AppCreate", New Object() {True})
    newVirtualDir.CommitChanges()

    _IISAdmin.CommitChanges()

    newVirtualDir.Close()
    Return True

  End Function

  Public Function Find(ByVal vdName As String) As DirectoryEntry
    _IISAdmin.RefreshCache()
    For Each loopDir As DirectoryEntry In _IISAdmin.Children
      ' Names compare case-insensitively, so "Docs" matches "docs".
      If loopDir.Name.ToLower = vdName.ToLower Then
        Return loopDir
      End If
    Next
    Return Nothing
  End Function

  Public Function Delete(ByVal vdName As String) As Boolean
    _IISAdmin.RefreshCache()
    Dim de As DirectoryEntry = Find(vdName)
    If de Is Nothing Then
      Return False
    End If
    _IISAdmin.Invoke("Delete", New String() {de.SchemaClassName, vdName})
    de.Close()
    _IISAdmin.CommitChanges()
    Return True
  End Function

End Class
