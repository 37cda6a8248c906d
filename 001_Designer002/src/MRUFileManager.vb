Option Strict On

Imports System.IO
Imports System.Xml

''' <summary>
''' Stack of recent file paths with the most recent on top; each path is held once.
''' </summary>
Public Class MRUFileManager
  Inherits System.Collections.Stack

  Const MAX_ITEMS As Integer = 10
  Const MRU_FILE_NAME As String = "mru.xml"
  Private _xdoc As New XmlDocument
  Private _path As String

  Public Sub New(ByVal appFolder As String)
    MyBase.new()

    _path = appFolder & "\" & MRU_FILE_NAME
    If File.Exists(_path) Then
      _xdoc.Load(_path)
    Else
      ' A missing file starts as an empty root, so no entries are loaded.
      _xdoc.LoadXml("<mru />")
    End If

    'Load XML file as Stack.
    Dim nl As XmlNodeList = _xdoc.DocumentElement.SelectNodes("file")
    Dim nd As XmlNode
    Dim i As Integer
    ' Pushing last to first leaves the first file element on top.
    For i = nl.Count - 1 To 0 Step -1 'Read from last to first item in MRU xml file.
      nd = nl.Item(i)
      ' Every file element needs a name attribute, or reading Value throws.
      AddFile(nd.Attributes("name").Value)
    Next


  End Sub

  ''' <summary>
  ''' Writes the list back in the format the constructor reads, the most recent file first.
  ''' </summary>
  Public Sub Save()
    _xdoc.LoadXml("<mru />")
    For Each pth As String In Me
      Dim el As XmlElement = _xdoc.CreateElement("file")
      el.SetAttribute("name", pth)
      _xdoc.DocumentElement.AppendChild(el)
    Next
    _xdoc.Save(_path)
  End Sub

  Public Sub AddFile(ByVal pth As String)
    ' Removing first keeps the path unique and moves it to the top.
    RemoveFile(pth)
    MyBase.Push(pth)
    ' Beyond MAX_ITEMS the oldest path, at the bottom, is dropped.
    If Count > MAX_ITEMS Then RemoveFile(CStr(ToArray()(Count - 1)))
  End Sub

  Public Sub RemoveFile(ByVal pth As String)
    If MyBase.Contains(pth) Then
      'we remove stack by creating helper array, re-creating stack and 
      'putting all but one items back. Stack has no real way of removing
      'specific items.
      Dim a As New ArrayList
      Dim item As String
      Dim e As IEnumerator = MyBase.GetEnumerator
      While e.MoveNext
        item = CType(e.Current, String)
        If item <> pth Then
          a.Insert(0, item)
        End If
      End While
      MyBase.Clear() 'clear Stack
      For Each item In a 'put all but one items back
        MyBase.Push(item)
      Next
    End If
  End Sub
End Class
