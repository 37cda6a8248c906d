''' <summary>
''' Holds shared file names, folder and extension names, and the separator characters used to build
''' and parse command strings. CommandTarget turns a colon-separated target such as "bk(A):dc(B)"
''' into book, document and element UIDs and writes them back in the same form.
''' </summary>
Public Module Constants

    ' Usually book store files
    Public Const STORE_FILE As String = "_storeCfg.xml"
    Public Const SEARCH_IDX_FILE As String = "_searchIdx.xml"
    Public Const UIDS_FILE As String = "_uids.xml"

    Public Const STORE_CONFIG_FOLDER As String = "mpSys"
    Public Const PROJECT_FILE_EXT As String = "mpcfg"

    Public Const COMMAND_SEPARATOR As Char = "?"c

    ' Viewport
    Public Const STARTUP_TARGET_KEY As String = "STARTUP_TARGET_KEY"

End Module

Public Class CommandTarget
    Public Const BOOK_PREFIX As String = "bk"
    Public Const DOC_PREFIX As String = "dc"
    Public Const ELEMENT_PREFIX As String = "em"
    Public Const DEFAULT_PARAMETER As String = "*"
    Public Const PARAM_SEPARATOR As Char = ":"c

    Public BookUID As String
    Public DocUID As String
    Public ElementUID As String

    Public Sub New(ByVal bkUID As String, ByVal dcUID As String, ByVal elemUID As String)
        Me.BookUID = bkUID
        Me.DocUID = dcUID
        Me.ElementUID = elemUID
    End Sub

    ''' <summary>
    ''' Parses segments of the form prefix(value). Prefix matching ignores case and surrounding
    ''' spaces, the value keeps its case, and unknown prefixes are ignored.
    ''' </summary>
    Public Sub New(ByVal sTarget As String)
        Dim params() As String = sTarget.Split(PARAM_SEPARATOR)
        If params.Length = 0 Or params.Length > 3 Then
            Throw New Exception("Invalid Navigation Parameters -- " + sTarget.ToString())
        End If

        ' Book and document default to "*" while the element stays Nothing, so "em(7)" yields "*",
        ' "*" and "7".
        Me.BookUID = DEFAULT_PARAMETER
        Me.DocUID = DEFAULT_PARAMETER

        Dim i As Integer
        ' Walking backwards makes the earliest of duplicate prefixes win: "dc(A):dc(B)" leaves
        ' DocUID as "A".
        For i = params.Length - 1 To 0 Step -1
            Dim prefix As String = params(i).Split("("c)(0).Trim().ToLower()
            Dim value As String = params(i).Split("("c)(1).Trim(" "c, ")"c)

            Select Case prefix
                Case BOOK_PREFIX
                    Me.BookUID = value
                Case DOC_PREFIX
                    Me.DocUID = value
                Case ELEMENT_PREFIX
                    Me.ElementUID = value
            End Select
        Next i
    End Sub

    Public Overrides Function ToString() As String
        Dim sRet As String

        ' sRet starts as Nothing, which VB compares equal to an empty string, so no separator
        ' precedes the first part. Empty or Nothing parts are skipped; parsing only "dc(X)" gives
        ' back "bk(*):dc(X)".
        If Me.BookUID <> String.Empty Then
            sRet += String.Format("{0}({1})", BOOK_PREFIX, Me.BookUID)
        End If
        If Me.DocUID <> String.Empty Then
            If sRet <> String.Empty Then
                sRet += PARAM_SEPARATOR
            End If
            sRet += String.Format("{0}({1})", DOC_PREFIX, Me.DocUID)
        End If
        If Me.ElementUID <> String.Empty Then
            If sRet <> String.Empty Then
                sRet += PARAM_SEPARATOR
            End If
            sRet += String.Format("{0}({1})", ELEMENT_PREFIX, Me.ElementUID)
        End If

        Return sRet
    End Function

End Class
