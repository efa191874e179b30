''' <summary>
''' Shared text helpers: cutting a text to a length, list lookups, one-line subjects and clean
''' GUIDs for file names.
''' </summary>
Public Class hString

    ''' <summary>
    ''' Keeps the start of Text, at most MaxLength characters in all. A text that is cut ends
    ''' with Ellipsis, which counts in MaxLength. Example: "abcdef", 4, "…" gives "abc…".
    ''' </summary>
    Public Shared Function AtMostStart(Text As String, MaxLength As Integer, Ellipsis As String) As String
        If Text Is Nothing Then Return String.Empty
        If MaxLength < 0 Then MaxLength = 0
        If Text.Length <= MaxLength Then Return Text
        If Ellipsis Is Nothing Then Ellipsis = String.Empty
        Dim Mark As String = Ellipsis.Substring(0, Math.Min(Ellipsis.Length, MaxLength))
        Return Text.Substring(0, MaxLength - Mark.Length) & Mark
    End Function

    ''' <summary>
    ''' True when Text equals one of the items. A List of Nothing holds no items.
    ''' </summary>
    Public Shared Function IsInList(Text As String, List() As String, IgnoreCase As Boolean) As Boolean
        If List Is Nothing Then Return False
        For Each Item In List
            If String.Compare(Text, Item, IgnoreCase) = 0 Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' A new GUID as 32 hexadecimal digits, without braces or dashes, safe as a file name.
    ''' </summary>
    Public Shared Function NewCleanGUID() As String
        Return Guid.NewGuid.ToString("N")
    End Function

    ''' <summary>
    ''' Line breaks become spaces, so the text fits one line, such as a mail subject.
    ''' </summary>
    Public Shared Function OnlyOneLine(Text As String) As String
        If Text Is Nothing Then Return String.Empty
        Return Text.Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ")
    End Function

End Class
