' Contract for objects that expose a settable template file name.
Imports System
Public Interface IDocumentWithTemplate

    Property TemplateFile() As String

End Interface
