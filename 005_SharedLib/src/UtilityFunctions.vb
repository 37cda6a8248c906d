''' <summary>
''' Provides static helpers for copying folder trees, turning names into .aspx page addresses,
''' writing XML attribute text, joining command strings and reading XML attributes.
''' </summary>
Public Class UtilityFunctions

    Private Const WORD_DIVIDER As Char = "-"c

    ''' <summary>Creates folders and copies content. For VP</summary>
    Public Shared Sub CreateAndCopyDirectory(ByVal src As String, ByVal dst As String)

        ' A trailing separator lets child names be appended directly to form destination paths.
        If dst.Substring(dst.Length - 1) <> System.IO.Path.DirectorySeparatorChar Then
            dst += System.IO.Path.DirectorySeparatorChar
        End If
        If Not System.IO.Directory.Exists(dst) Then
            System.IO.Directory.CreateDirectory(dst)
        End If
        Dim fileList As String() = System.IO.Directory.GetFileSystemEntries(src)
        Dim file As String
        For Each file In fileList
            ' Subfolders recurse with the same rules, and files overwrite any existing copy at the
            ' destination.
            If System.IO.Directory.Exists(file) Then
                CreateAndCopyDirectory(file, dst + System.IO.Path.GetFileName(file))
            Else
                System.IO.File.Copy(file, dst + System.IO.Path.GetFileName(file), True)
            End If
        Next file
    End Sub

    ''' <summary>
    ''' Example: " My Book? " trims to "My Book?", becomes "my-book?" after space replacement and
    ''' lowercasing, then "my-book-" once "?" is replaced, and returns "my-book-.aspx".
    ''' </summary>
    Public Shared Function CreateVPAddress(ByVal name As String) As String
        ' Replace invalid file name characters including spaces
        Dim s As String = name.Trim().Replace(" ", "-").ToLower()

        Dim invalidFileNameChars() As Char = System.IO.Path.InvalidPathChars
        Dim c As Char
        ' The scan is skipped when no listed character occurs, and each replacement uses the
        ' hyphen divider.
        If s.IndexOfAny(invalidFileNameChars) >= 0 Then
            For Each c In invalidFileNameChars
                s = s.Replace(c, WORD_DIVIDER)
            Next c
        End If

        ' Then replace invalid URL characters
        Dim invalidURLChars() As Char = {"/"c, "?"c, "&"c, "\"c, "*"c, ChrW(34), "<"c, ">"c, "|"c, "#"c, "%"c, ":"c, ";"c}
        Dim cu As Char
        If s.IndexOfAny(invalidURLChars) >= 0 Then
            For Each cu In invalidURLChars
                s = s.Replace(cu, WORD_DIVIDER)
            Next cu
        End If
        s += ".aspx"

        Return s
    End Function


    Public Shared Function SaveAttribute(ByVal attrName As String, ByVal attrValue As Object) As String
        ' Leading and trailing spaces let several results be concatenated into an element's
        ' attribute list, e.g. " id="5" ".
        Return String.Format(" {0}=""{1}"" ", attrName, attrValue)
    End Function

    Public Shared Function ConvertArguments(ByVal cmd As String, ByVal target As String, ByVal params As String) As String
        ' Example: "open", "bk(1)" and "x" give "open?bk(1)?x".
        Return cmd + Constants.COMMAND_SEPARATOR + target + Constants.COMMAND_SEPARATOR + params
    End Function

    Public Shared Function GetAttributeSafe(ByVal xn As System.Xml.XmlNode, ByVal sName As String) As String
        ' A missing attribute yields an empty string instead of failing, and present values are
        ' trimmed.
        If xn.Attributes.ItemOf(sName) Is Nothing Then
            Return String.Empty
        Else
            Return xn.Attributes(sName).Value.Trim()
        End If
    End Function
End Class
