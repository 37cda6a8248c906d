Imports System.Xml
Imports System.Xml.Xpath
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class SearchResultsCollection
    Inherits CollectionBase

    'constructor
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub Add(ByVal result As SearchResult)
        List.Add(result)
    End Sub

    Public Function Item(ByVal idx As Integer) As SearchResult
        Return CType(List(idx), SearchResult)
    End Function

    ''' <summary>
    ''' Returns the first result with an equal Target, or Nothing.
    ''' </summary>
    Public Function Item(ByVal keyTarget As String) As SearchResult
        Dim objSR As SearchResult
        For Each objSR In List
            If objSR.Target = keyTarget Then
                Return objSR
            End If
        Next
        'not found
        Return Nothing
    End Function
End Class

''' <summary>
''' ToString and the string constructor round-trip Score, Target, Label and Sample joined by "^".
''' SearchString is not included. Label and Sample, texts from the documents, are URL-encoded, so
''' a "^" in them stays in its field.
''' </summary>
Public Class SearchResult
    Const SEPARATOR As Char = "^"c

    Public Score As Integer
    Public Target As String
    Public Label As String
    Public Sample As String
    Public SearchString As String

    'Constructor Overload
    Public Sub New(ByVal scor As Integer, _
                   ByVal trgt As String, _
                   ByVal lbl As String, _
                   ByVal samp As String, _
                   ByVal srchString As String)
        Score = scor
        Target = trgt
        Label = lbl
        Sample = samp
        SearchString = srchString
    End Sub

    'Deserializing constructor:
    Public Sub New(ByVal sStr As String)
        Dim aParams() As String = sStr.Split(SEPARATOR)
        ' The first part must parse as an Integer, and fewer than four parts throws when indexing.
        Score = CType(aParams(0), Integer)
        Target = aParams(1)
        Label = HttpUtility.UrlDecode(aParams(2))
        Sample = HttpUtility.UrlDecode(aParams(3))
    End Sub

    Public Overrides Function ToString() As String
        Return String.Format("{0}^{1}^{2}^{3}", _
                                   Score, _
                                   Target, _
                                   HttpUtility.UrlEncode(Label), _
                                   HttpUtility.UrlEncode(Sample) _
                                   )
    End Function

End Class

Public Class SearchEngine
    Private _store As Store

    Public Const MAX_SEARCH_STRING_LEN As Integer = 50
    Public Const WING_SPAN As Integer = 40
    Public Const MAX_RESULTS_TO_SEARCH As Integer = 100

    Public Const MIN_WORD_LENGTH As Integer = 2

    Public Sub New(ByVal ref As Store)
        _store = ref
    End Sub

    Public Function GoSearch(ByVal txt2srch As String, ByVal filter As String) As ArrayList
        Dim aFinal As New ArrayList

        Dim aUnsorted As ArrayList = MainSearchRoutine(txt2srch, filter)
        For Each objSR As SearchResult In aUnsorted
            aFinal.Add(objSR)
        Next

        'default sort: most hits first
        aFinal.Sort(New mySearchComparer)

        Return aFinal
    End Function

    Private Function MainSearchRoutine(ByVal txt2srch As String, ByVal filter As String) As ArrayList
        Dim aResults As New ArrayList

        'check to exit
        If txt2srch = String.Empty Then Return aResults
        txt2srch = txt2srch.Trim()

        'MASSAGE search string
        Dim searchStr As String = txt2srch
        ' Keeps MAX_SEARCH_STRING_LEN - 1 characters: a 60-character input is cut to 49.
        If searchStr.Length > MAX_SEARCH_STRING_LEN Then searchStr = searchStr.Substring(0, MAX_SEARCH_STRING_LEN - 1)
        'Prepare words for search
        searchStr = searchStr.Trim.ToLower()
        'now eliminate relatively insignificant words
        searchStr = searchStr.Replace(" a ", " ")
        searchStr = searchStr.Replace(" at ", " ")
        searchStr = searchStr.Replace(" and ", " ")
        searchStr = searchStr.Replace(" all ", " ")
        searchStr = searchStr.Replace(" or ", " ")
        searchStr = searchStr.Replace(" of ", " ")
        searchStr = searchStr.Replace(" not ", " ")
        searchStr = searchStr.Replace(" in ", " ")
        searchStr = searchStr.Replace(" are ", " ")
        searchStr = searchStr.Replace(" to ", " ")
        searchStr = searchStr.Replace(" is ", " ")
        searchStr = searchStr.Replace(" on ", " ")
        searchStr = searchStr.Replace(" out ", " ")
        searchStr = searchStr.Replace(" the ", " ")
        ' Runs of spaces produce empty entries; the length check below drops them.
        Dim aWords() As String = searchStr.Split(" "c)

        For Each sWord As String In aWords
            sWord = sWord.Trim

            'check length
            If sWord.Length < MIN_WORD_LENGTH Then GoTo skipWord

            For Each ssi As SharedLib.SearchSetupItem In _store.SearchSetup
                ' "(All)" matches every setup item; otherwise only the item whose ItemName equals
                ' filter.
                If ssi.ItemName = filter OrElse filter = Search.SEARCH_ALL Then
                    Dim iOrigSize As Integer = aResults.Count
                    GetResultsForSearchItem(aResults, ssi, sWord)
                    Dim iNewSize As Integer = aResults.Count

                    ' The count covers all words so far. This leaves only the inner loop, so later
                    ' words are still searched and the list can grow past MAX_RESULTS_TO_SEARCH.
                    If iNewSize > MAX_RESULTS_TO_SEARCH Then Exit For
                    'break out once the current word has produced new results.  This is required to speed up the following search
                    If iNewSize > iOrigSize Then Exit For
                End If
            Next
skipWord:
        Next

        Return aResults
    End Function

    ''' <summary>
    ''' Matches are appended to resArr in place.
    ''' </summary>
    Private Function GetResultsForSearchItem(ByVal resArr As ArrayList, ByVal ssi As SharedLib.SearchSetupItem, ByVal sWord As String) As ArrayList
        Dim xnl As XmlNodeList = _
            _store.MyManager.SearchIdx.DocumentElement.SelectNodes(String.Format("searchItem[@uid=""{0}""]/target", ssi.UID))

        For Each xn As XmlNode In xnl
            Dim cmdT As New SharedLib.CommandTarget(xn.InnerText)
            Dim objBook As Book = _store.Item(cmdT.BookUID)
            Dim objDC As BaseDoc = objBook.Item(cmdT.DocUID)
            If objDC.DocType = BaseDoc.ENUM_DOC_TYPE.XML_DOCUMENT OrElse _
                objDC.DocType = BaseDoc.ENUM_DOC_TYPE.ITEM_LIST_DOCUMENT Then

                'documents must be loaded to be searched
                objDC.Load()

                'Process search expression
                Dim xnlTarg As XmlNodeList = objDC.DocumentElement.SelectNodes(ssi.SearchExpression)
                If xnlTarg IsNot Nothing Then
                    For Each xnTarg As XmlNode In xnlTarg
                        'GET CONTENT STRING FROM THE MATCH
                        Dim sTarget As String = String.Empty

                        ' Element nodes have no Value; their direct text children are joined, each
                        ' prefixed by "...". For <p>ab<b>c</b>de</p> this gives "...ab...de".
                        If xnTarg.Value Is Nothing Then
                            For Each xn2 As XmlNode In xnTarg.ChildNodes
                                If xn2.NodeType = XmlNodeType.Text Then
                                    sTarget &= "..." & xn2.Value
                                End If
                            Next
                        Else
                            sTarget = xnTarg.Value
                        End If

                        If sTarget <> String.Empty Then
                            'make the string look like what we want
                            sTarget = sTarget.Trim.ToLower()
                            ' Both sides are lower case, so matching ignores case. It is a
                            ' substring match ("art" matches "party"), and only the first
                            ' occurrence feeds the sample.
                            Dim idx As Integer = sTarget.IndexOf(sWord)
                            If idx >= 0 Then
                                'Deterimine target
                                Dim sTrgt As String
                                If objDC.DocType = BaseDoc.ENUM_DOC_TYPE.XML_DOCUMENT Then
                                    sTrgt = String.Format("bk({0}):dc({1})", objBook.UID, objDC.UID)
                                ElseIf objDC.DocType = BaseDoc.ENUM_DOC_TYPE.ITEM_LIST_DOCUMENT Then
                                    sTrgt = String.Format("bk({0}):dc({1}):em({2})", objBook.UID, objDC.UID, GetItemElementUID(xnTarg))
                                End If

                                '*** Cross-search-item HACK
                                '*** determine if result has already been achieved with another search term.  If so, add the value of that search to the current item. This should rank items higher in terms of relevance
                                '*** also, distinguish different results with the same target and label properties using the search string property

                                'check if result already exists
                                Dim si As SearchResult = Nothing
                                ' Results are keyed on target plus word. The same word matching
                                ' the same target again adds 1 to the score; a different word on
                                ' that target gets its own entry.
                                For i As Integer = 0 To resArr.Count - 1
                                    si = CType(resArr.Item(i), SearchResult)
                                    If si.Target = sTrgt AndAlso _
                                        si.SearchString = sWord Then
                                        'Duplicate: add this search to the current value of the cross-search-item search so that items that score higher on multiple search terms get a higher score
                                        'overall (and come out higher in the list of results)
                                        si.Score += 1
                                        Exit For
                                    End If
                                    ' Reset so that Nothing after the loop means no existing entry
                                    ' matched.
                                    si = Nothing
                                Next
                                If si Is Nothing Then
                                    Dim ss As New SearchResult(1, _
                                                               sTrgt, _
                                                               objDC.Label, _
                                                               GetSampleString(sTarget, sWord, idx), _
                                                               sWord)
                                    resArr.Add(ss)
                                End If

                            End If
                        End If
                    Next
                End If
            End If
        Next

    End Function

    Private Function GetItemElementUID(ByRef xn As XmlNode) As String
        'Locate the source element among the ancestors of this element
        Dim xnl As XmlNodeList = _
            xn.SelectNodes("ancestor::*")

        ' SelectNodes returns ancestors in document order, so index 1 is the child of the document
        ' element on this path. Fewer than two element ancestors yields Nothing and an empty uid.
        Dim xnSrc As XmlNode = xnl(1)
        If xnSrc Is Nothing Then Return String.Empty
        If xnSrc.Attributes("uid") Is Nothing Then Return String.Empty

        'Return the item's uid property
        Return xnSrc.Attributes("uid").Value

    End Function

    Private Function GetSampleString(ByRef sText As String, ByVal s2mark As String, ByVal curIdx As Integer) As String
        ' With WING_SPAN 40 and curIdx 100 the excerpt spans 60..140. With curIdx 10 it starts at
        ' 0 and the 30 unused characters extend the end to 80.
        Dim startIdx As Integer = curIdx - WING_SPAN
        Dim endIdx As Integer
        Dim impliedWings As Integer = 0 'how many chars were 'given up'
        If startIdx < 0 Then
            startIdx = 0
            impliedWings = WING_SPAN - curIdx
        End If

        Dim sVal As String = ""
        'Make sure user can see something ambiguous is happening
        If startIdx > 0 Then sVal &= "... "

        endIdx = curIdx + WING_SPAN + impliedWings
        ' Past the end of the text the remainder is taken with no trailing " ...".
        If endIdx >= sText.Length Then
            sVal &= sText.Substring(startIdx)
        Else
            'Show the excerpt from the doc
            sVal &= sText.Substring(startIdx, endIdx - startIdx + 1) & " ..."
        End If

        'mark found word with bold tags
        Dim aParts() As String = sVal.Split(New String() {s2mark}, StringSplitOptions.None)
        For i As Integer = 0 To aParts.Length - 1
            aParts(i) = HttpUtility.HtmlEncode(aParts(i))
        Next
        sVal = String.Join(String.Format("<B>{0}</B>", HttpUtility.HtmlEncode(s2mark)), aParts)

        Return sVal
    End Function

    'Define an IComparer-derived class to sort search results
    'by score, largest scores at the head of the array
    Public Class mySearchComparer
        Implements IComparer

        Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim _x As SearchResult = CType(x, SearchResult)
            Dim _y As SearchResult = CType(y, SearchResult)

            'highest number first
            Return _y.Score.CompareTo(_x.Score)
        End Function
    End Class

End Class
