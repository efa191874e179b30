''' <summary>
''' Shared helpers for lists: shuffling, comparing, removing duplicate or matching entries in place,
''' keeping a size-limited most-recent list, converting to and from StringCollection and ComboBox
''' items, and rendering objects as separated or fixed-width text. The removal methods change the
''' list passed to them. They walk it with an index that advances only when the current item is
''' kept, because RemoveAt shifts the next item into the same slot. ListToTSV and ListToFixedWidth
''' take column names from the first element through hReflection and then read each element's values
''' by those names. They clean each value with TSVSafe and hString.AtMostStart, and use
''' IsListOrArray to decide whether a value expands into several sub-values. The only state kept
''' between calls is the Static Random in Randomize.
''' </summary>
Public Class hList

    Public Shared Function IsListOrArray(Type As System.Type) As Boolean
        ' String implements IEnumerable (of Char), so it is excluded here; otherwise the table
        ' writers would treat a string value as a list and emit it character by character.
        If Type.Equals(GetType(String)) Then
            Return False
        End If
        Return GetType(System.Collections.IEnumerable).IsAssignableFrom(Type)
    End Function

    ''' <summary>
    ''' List is late-bound and only needs Count, an indexer, RemoveAt and Add. Each pass moves a
    ''' randomly chosen remaining item into NewList until the list is empty, and then the same list
    ''' object is refilled in the new order. Lists with zero or one item return unchanged.
    ''' </summary>
    Public Shared Sub Randomize(ByRef List As Object)
        If List.Count < 2 Then
            Return
        End If
        Dim NewList As New List(Of Object)
        ' A Static local in a Shared method is created once and reused by every later call.
        Static Randomizer As New Random
        Do Until List.Count = 0
            Dim Index As Integer = Randomizer.Next(0, List.Count)
            NewList.Add(List(Index))
            List.RemoveAt(Index)
        Loop
        For Each Element In NewList
            List.Add(Element)
        Next
    End Sub

    ''' <summary>
    ''' The comparison is position by position and case-sensitive, so order matters: {"a","b"} and
    ''' {"b","a"} give False, and so do {"a"} and {"A"}.
    ''' </summary>
    Public Shared Function SameContentListOfString(First As List(Of String), Second As List(Of String)) As Boolean
        If First.Count <> Second.Count Then
            Return False
        End If
        For Counter1 = 0 To First.Count - 1
            If String.Compare(First(Counter1), Second(Counter1)) <> 0 Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Keeps the first occurrence and removes later ones. For example, {"A","b","a"} with
    ''' IgnoreCase True becomes {"A","b"}. The cost is quadratic in the list length.
    ''' </summary>
    Public Shared Sub RemoveDuplicates(ByRef List As List(Of String), IgnoreCase As Boolean)
        Dim Counter1 As Integer
        While Counter1 < List.Count
            Dim Counter2 = Counter1 + 1
            While Counter2 < List.Count
                If String.Compare(List(Counter1), List(Counter2), IgnoreCase) = 0 Then
                    ' Counter2 is not advanced here, because the item after the removed one now
                    ' sits at Counter2 and must still be checked.
                    List.RemoveAt(Counter2)
                Else
                    Counter2 += 1
                End If
            End While
            Counter1 += 1
        End While
    End Sub

    ''' <summary>
    ''' Items are compared with VB's = on Object values, which is resolved at run time from the
    ''' items' actual types rather than by reference.
    ''' </summary>
    Public Shared Sub RemoveDuplicates(ByRef List As List(Of Object))
        Dim Counter1 As Integer
        While Counter1 < List.Count
            Dim Counter2 = Counter1 + 1
            While Counter2 < List.Count
                If List(Counter1) = List(Counter2) Then
                    List.RemoveAt(Counter2)
                Else
                    Counter2 += 1
                End If
            End While
            Counter1 += 1
        End While
    End Sub

    ''' <summary>
    ''' Items are compared by their ToString text, so the Integer 1 and the String "1" count as
    ''' duplicates. Every item must therefore be non-Nothing.
    ''' </summary>
    Public Shared Sub RemoveDuplicates(ByRef List As List(Of Object), IgnoreCase As Boolean)
        Dim Counter1 As Integer
        While Counter1 < List.Count
            Dim Counter2 = Counter1 + 1
            While Counter2 < List.Count
                If String.Compare(List(Counter1).ToString, List(Counter2).ToString, IgnoreCase) = 0 Then
                    List.RemoveAt(Counter2)
                Else
                    Counter2 += 1
                End If
            End While
            Counter1 += 1
        End While
    End Sub

    ''' <summary>
    ''' Checks the lengths first and then each byte, returning at the first difference.
    ''' </summary>
    Public Shared Function SameContentByteArray(First As Byte(), Second As Byte()) As Boolean
        If First.Length <> Second.Length Then
            Return False
        End If
        For Counter1 = 0 To First.Length - 1
            If First(Counter1) <> Second(Counter1) Then
                Return False
            End If
        Next
        Return True
    End Function

    Public Shared Sub RemoveIfEndsWith(ByRef List As List(Of String), EndsWith As String, IgnoreCase As Boolean)
        ' Every string ends with the empty string, so without this early exit an empty suffix
        ' would remove every item.
        If EndsWith.Length = 0 Then
            Exit Sub
        End If
        Dim ComparisonMode As StringComparison
        If IgnoreCase Then
            ComparisonMode = StringComparison.OrdinalIgnoreCase
        Else
            ComparisonMode = StringComparison.Ordinal
        End If
        Dim Counter1 As Integer = 0
        While Counter1 < List.Count
            If List(Counter1).EndsWith(EndsWith, ComparisonMode) Then
                List.RemoveAt(Counter1)
            Else
                Counter1 += 1
            End If
        End While
    End Sub

    ''' <summary>
    ''' Same in-place sweep as RemoveIfEndsWith, but matching prefixes. An empty prefix also returns
    ''' early because it would match every item.
    ''' </summary>
    Public Shared Sub RemoveIfStartsWith(ByRef List As List(Of String), StartsWith As String, IgnoreCase As Boolean)
        If StartsWith.Length = 0 Then
            Exit Sub
        End If
        Dim ComparisonMode As StringComparison
        If IgnoreCase Then
            ComparisonMode = StringComparison.OrdinalIgnoreCase
        Else
            ComparisonMode = StringComparison.Ordinal
        End If
        Dim Counter1 As Integer = 0
        While Counter1 < List.Count
            If List(Counter1).StartsWith(StartsWith, ComparisonMode) Then
                List.RemoveAt(Counter1)
            Else
                Counter1 += 1
            End If
        End While
    End Sub

    Public Shared Sub RemoveIfContains(ByRef List As List(Of String), Contains As String)
        ' String.Contains matches ordinally and case-sensitively, and an empty needle would match
        ' every item, hence the early exit.
        If Contains.Length = 0 Then
            Exit Sub
        End If
        Dim Counter1 As Integer = 0
        While Counter1 < List.Count
            If List(Counter1).Contains(Contains) Then
                List.RemoveAt(Counter1)
            Else
                Counter1 += 1
            End If
        End While
    End Sub

    ''' <summary>
    ''' Inserts or moves NewString at the first place of the list of strings,
    ''' if not already there. Ensures the list has a maximum of MaxCount elements.
    ''' </summary>
    ''' <param name="NewString"></param>
    ''' <param name="Strings"></param>
    ''' <param name="MaxCount"></param>
    Public Shared Sub InsertStringToStrings(
        NewString As String, ByRef Strings As List(Of String), MaxCount As Integer)
        ' A Nothing list is replaced by an empty one even when NewString is Nothing, so the caller
        ' always gets a list back.
        If Strings Is Nothing Then
            Strings = New List(Of String)
        End If
        If NewString Is Nothing Then
            Exit Sub
        End If
        NewString = NewString.Trim()
        ' Inserting first and then scanning from the end down to index 1 removes one older copy,
        ' if any, without touching the new front item. For example, {"b","a","c"} with "a" becomes
        ' {"a","b","a","c"} and then {"a","b","c"}.
        Strings.Insert(0, NewString)
        For Counter1 = Strings.Count - 1 To 1 Step -1
            If Strings(Counter1) = NewString Then
                Strings.RemoveAt(Counter1)
                Exit For
            End If
        Next
        ' Drops items from the end, the oldest ones. With MaxCount 2 the list above becomes
        ' {"a","b"}; a MaxCount of zero or less empties the list.
        While Strings.Count > MaxCount
            Strings.RemoveAt(Strings.Count - 1)
        End While
    End Sub

    ''' <summary>
    ''' Copies the strings into a new StringCollection through an array, so later changes to either
    ''' side do not affect the other.
    ''' </summary>
    Public Shared Function StringsToCollection(Strings As List(Of String)) As System.Collections.Specialized.StringCollection
        StringsToCollection = New System.Collections.Specialized.StringCollection
        StringsToCollection.AddRange(Strings.ToArray)
    End Function

    Public Shared Function StringsFromCollection(
        Collection As System.Collections.Specialized.StringCollection, LeaveEmpty As Boolean) _
        As List(Of String)
        ' A Nothing collection is treated as empty.
        If Collection Is Nothing Then
            Collection = New System.Collections.Specialized.StringCollection
        End If
        StringsFromCollection = New List(Of String)
        Dim Enumerator = Collection.GetEnumerator
        While Enumerator.MoveNext
            StringsFromCollection.Add(Enumerator.Current)
        End While
        ' Unless LeaveEmpty is set, an empty result gets one empty string, so callers that index
        ' item 0, such as FillComboBoxWithStrings, find an item.
        If Not LeaveEmpty AndAlso StringsFromCollection.Count = 0 Then
            StringsFromCollection.Add(String.Empty)
        End If
    End Function

    ''' <summary>
    ''' IndexOf uses ordinal, case-sensitive string equality. New strings are appended at the end.
    ''' </summary>
    Public Shared Sub InsertStringIfNotThere(Element As String, ByRef List As List(Of String))
        If List.IndexOf(Element) < 0 Then
            List.Add(Element)
        End If
    End Sub

    ''' <summary>
    ''' The list is checked after each add, so repeats inside Elements are also added only once.
    ''' </summary>
    Public Shared Sub InsertStringIfNotThere(Elements() As String, ByRef List As List(Of String))
        For Each Element In Elements
            If List.IndexOf(Element) < 0 Then
                List.Add(Element)
            End If
        Next
    End Sub

    Public Shared Sub InsertStringIfNotThere(Elements As List(Of String), ByRef List As List(Of String))
        For Each Element In Elements
            If List.IndexOf(Element) < 0 Then
                List.Add(Element)
            End If
        Next
    End Sub

    ''' <summary>
    ''' A whitespace-only item counts as empty even when Trim is False. Trim only decides whether
    ''' the kept items are trimmed as well.
    ''' </summary>
    Public Shared Sub RemoveEmptyStrings(ByRef List As List(Of String), Trim As Boolean)
        If List.Count = 0 Then
            Exit Sub
        End If
        Dim Counter1 As Integer = 0
        While Counter1 < List.Count
            If List(Counter1).Trim.Length = 0 Then
                List.RemoveAt(Counter1)
            Else
                If Trim Then
                    List(Counter1) = List(Counter1).Trim
                End If
                Counter1 += 1
            End If
        End While
    End Sub

    ''' <summary>
    ''' Strings must hold at least one item, since selecting index 0 needs one.
    ''' </summary>
    Public Shared Sub FillComboBoxWithStrings(ByRef ComboBox As ComboBox, Strings As List(Of String))
        ComboBox.Items.Clear()
        ComboBox.Items.AddRange(Strings.ToArray)
        ComboBox.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Each item is converted with ToString, so non-string items come back as their text.
    ''' </summary>
    Public Shared Function GetStringsFromCombobox(ByRef ComboBox As ComboBox) As List(Of String)
        GetStringsFromCombobox = New List(Of String)
        For Each Item In ComboBox.Items
            GetStringsFromCombobox.Add(Item.ToString)
        Next
    End Function

    ''' <summary>
    ''' The first line holds the property names followed by the field names. Each element then gets
    ''' one line with its values in the same order, and every line, including the last, ends with a
    ''' line break. A negative MaxFieldSize means no limit, while zero is passed on to
    ''' hString.AtMostStart unchanged.
    ''' </summary>
    Public Shared Function ListToTSV(
        List As IEnumerable(Of Object), Properties As Boolean, Fields As Boolean, Ignore() As String,
        MaxFieldSize As Integer, Separator As String, SubValueSeparator As String) As String
        If List.Count = 0 Then
            Return String.Empty
        End If
        If MaxFieldSize < 0 Then
            MaxFieldSize = Integer.MaxValue
        End If
        Dim StringBuilder As New System.Text.StringBuilder(65535)
        Dim PropertyNames As New List(Of String)
        Dim FieldNames As New List(Of String)
        If Properties Then
            ' Names come only from the first element, so every element is read by those names.
            PropertyNames = hReflection.GetPublicPropertyNames(List.ElementAtOrDefault(0), Ignore)
        End If
        If Fields Then
            FieldNames = hReflection.GetPublicFieldNames(List.ElementAtOrDefault(0), Ignore)
        End If
        For Counter1 = 0 To PropertyNames.Count - 1
            StringBuilder.Append(PropertyNames(Counter1))
            ' A separator follows the last property name only when field names come after it.
            If Counter1 < PropertyNames.Count - 1 OrElse FieldNames.Count > 0 Then
                StringBuilder.Append(Separator)
            End If
        Next
        For Counter1 = 0 To FieldNames.Count - 1
            StringBuilder.Append(FieldNames(Counter1))
            If Counter1 < FieldNames.Count - 1 Then
                StringBuilder.Append(Separator)
            End If
        Next
        StringBuilder.AppendLine()
        For Each Element In List
            Dim Values As New List(Of Object)
            For Each Name In PropertyNames
                Values.Add(hReflection.GetPublicPropertyValue(Element, Name))
            Next
            For Each Name In FieldNames
                Values.Add(hReflection.GetPublicFieldValue(Element, Name))
            Next
            For Counter1 = 0 To Values.Count - 1
                If Values(Counter1) Is Nothing Then
                    'now what can we do here?
                    StringBuilder.Append("[Nothing]")
                Else
                    If Not IsListOrArray(Values(Counter1).GetType) Then
                        StringBuilder.Append(
                            hString.AtMostStart(TSVSafe(Values(Counter1).ToString, Separator), MaxFieldSize, "…"))
                    Else
                        ' A list or array value is read late-bound through Count and an index, and
                        ' its items are joined with SubValueSeparator. Each item is cleaned and
                        ' limited to MaxFieldSize separately.
                        For Index As Integer = 0 To Values(Counter1).Count - 1
                            StringBuilder.Append(hString.AtMostStart(
                                TSVSafe(Values(Counter1)(Index).ToString, Separator), MaxFieldSize, "…"))
                            If Index < Values(Counter1).Count - 1 Then
                                StringBuilder.Append(SubValueSeparator)
                            End If
                        Next
                    End If
                End If
                If Counter1 < Values.Count - 1 Then
                    StringBuilder.Append(Separator)
                End If
            Next
            StringBuilder.AppendLine()
        Next
        ListToTSV = StringBuilder.ToString
    End Function

    ''' <summary>
    ''' Tabs and the separator become " ↔ ", and CR and LF each become " ↕ ", so a value can neither
    ''' split a column nor break a row. For example, "a,b" + CRLF + "c" with "," gives "a ↔ b ↕  ↕
    ''' c". The empty-separator check is needed because StringBuilder.Replace rejects an empty
    ''' search string.
    ''' </summary>
    Public Shared Function TSVSafe(ByRef Input As String, Separator As String) As String
        Dim StringBuilder As New Text.StringBuilder(Input)
        StringBuilder.Replace(vbTab, " ↔ ")
        If Separator.Length <> 0 Then
            StringBuilder.Replace(Separator, " ↔ ")
        End If
        StringBuilder.Replace(vbCr, " ↕ ")
        StringBuilder.Replace(vbLf, " ↕ ")
        TSVSafe = StringBuilder.ToString
    End Function

    ''' <summary>
    ''' Builds a table that is a list of columns, each headed by its name, with one cell per
    ''' element. Every column is padded to its widest cell, and the rows are then written joined by
    ''' Separator, separated by CRLF, with no trailing line break.
    ''' </summary>
    Public Shared Function ListToFixedWidth(
        List As IEnumerable(Of Object), Properties As Boolean, Fields As Boolean, Ignore() As String,
        MaxFieldSize As Integer, Separator As String, SubValueSeparator As String,
        PadChar As Char, LeftAlign As Boolean) As String
        If List.Count = 0 Then
            Return String.Empty
        End If
        If PadChar = vbNullChar Then
            PadChar = " "c
        End If
        ' Unlike ListToTSV, zero also means no limit here.
        If MaxFieldSize <= 0 Then
            MaxFieldSize = Integer.MaxValue
        End If
        Dim PropertyNames As New List(Of String)
        Dim FieldNames As New List(Of String)
        If Properties Then
            PropertyNames = hReflection.GetPublicPropertyNames(List.ElementAtOrDefault(0), Ignore)
        End If
        If Fields Then
            FieldNames = hReflection.GetPublicFieldNames(List.ElementAtOrDefault(0), Ignore)
        End If
        Dim Table As New List(Of List(Of String))
        For Each Name In PropertyNames
            Table.Add(New List(Of String) From {Name})
        Next
        For Each Name In FieldNames
            Table.Add(New List(Of String) From {Name})
        Next
        For Each Element In List
            Dim Values As New List(Of Object)
            For Each Name In PropertyNames
                Values.Add(hReflection.GetPublicPropertyValue(Element, Name))
            Next
            For Each Name In FieldNames
                Values.Add(hReflection.GetPublicFieldValue(Element, Name))
            Next
            For Counter1 = 0 To Values.Count - 1
                If Values(Counter1) Is Nothing Then
                    Table(Counter1).Add("[Nothing]")
                Else
                    If Not IsListOrArray(Values(Counter1).GetType) Then
                        ' A plain value is cleaned with an empty separator, so only tabs and line
                        ' breaks are replaced. List items below are also cleaned of Separator.
                        Table(Counter1).Add(hString.AtMostStart(
                            TSVSafe(Values(Counter1).ToString, ""), MaxFieldSize, "…"))
                    Else
                        ' A list fills one cell, with its items joined by SubValueSeparator.
                        Dim Cell As String = String.Empty
                        For Index As Integer = 0 To Values(Counter1).Count - 1
                            Cell &= hString.AtMostStart(
                                TSVSafe(Values(Counter1)(Index).ToString, Separator), MaxFieldSize, "…")
                            If Index < Values(Counter1).Count - 1 Then
                                Cell &= SubValueSeparator
                            End If
                        Next
                        Table(Counter1).Add(Cell)
                    End If
                End If
            Next
        Next
        ' The width is the longest cell, header included. For example, {"Name","Al","Barbara"}
        ' gives 7, so with LeftAlign "Al" becomes "Al" followed by five PadChar.
        For Each Column In Table
            Dim MaxLength As Integer = 0
            For Each Item In Column
                If Item.Length > MaxLength Then
                    MaxLength = Item.Length
                End If
            Next
            For Counter1 = 0 To Column.Count - 1
                If LeftAlign Then
                    Column(Counter1) = Column(Counter1).PadRight(MaxLength, PadChar)
                Else
                    Column(Counter1) = Column(Counter1).PadLeft(MaxLength, PadChar)
                End If
            Next
        Next
        ' With neither properties nor fields selected there are no columns, and Table(0) below
        ' would not exist.
        If Table.Count = 0 Then
            Return String.Empty
        End If
        Dim StringBuilder As New System.Text.StringBuilder(65535)
        ' Table(0).Count is one header row plus one row per element, and every column has the same
        ' count.
        For CounterY = 0 To Table(0).Count - 1
            For CounterX = 0 To Table.Count - 1
                StringBuilder.Append(Table(CounterX)(CounterY))
                If CounterX < Table.Count - 1 Then
                    StringBuilder.Append(Separator)
                End If
            Next
            If CounterY < Table(0).Count - 1 Then
                StringBuilder.Append(vbCrLf)
            End If
        Next
        ListToFixedWidth = StringBuilder.ToString
    End Function

End Class
