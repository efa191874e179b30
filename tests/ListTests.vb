Imports System.Collections.Specialized
Imports System.Windows.Forms

Public Class ListTests

    ''' <summary>
    ''' Row mixes one property with public fields. The TSV and fixed-width tests expect both kinds
    ''' as columns in declaration order, with Tags shown as its items joined by the list separator.
    ''' </summary>
    Public Class Row
        Public Property Name As String
        Public Count As Integer
        Public Tags As List(Of String)
    End Class

    <Fact>
    Public Sub ListEditsKeepTheirRules()
        ' Assert.Same checks that Randomize keeps the same list object, and the sorted comparison
        ' checks that no item is lost or doubled.
        Dim Items As Object = New List(Of Object) From {1, 2, 3, 4, 5, 6}
        Dim Same = Items
        hList.Randomize(Items)
        Assert.Same(Same, Items)
        Assert.Equal({1, 2, 3, 4, 5, 6}, CType(Items, List(Of Object)).Cast(Of Integer).OrderBy(Function(I) I))

        Dim Names As New List(Of String) From {"a", "B", "A", "b", "c"}
        ' When case is ignored, the first spelling of each name stays: "A" and "b" go as repeats
        ' of "a" and "B", and the order is kept.
        hList.RemoveDuplicates(Names, True)
        Assert.Equal({"a", "B", "c"}, Names)
        Dim Objects As New List(Of Object) From {1, "1", 2}
        ' Even without case folding, 1 and "1" are expected to count as the same item, which
        ' leaves two.
        hList.RemoveDuplicates(Objects, False)
        Assert.Equal(2, Objects.Count)

        Dim Files As New List(Of String) From {"x.TMP", "y.txt", "tmp.z", "note"}
        ' "x.TMP" goes by its ending with case ignored. "tmp.z" stays because the start check is
        ' case-sensitive and "TMP" differs from "tmp". "note" goes because it contains "ot".
        hList.RemoveIfEndsWith(Files, ".tmp", True)
        hList.RemoveIfStartsWith(Files, "TMP", False)
        hList.RemoveIfContains(Files, "ot")
        Assert.Equal({"y.txt", "tmp.z"}, Files)
        ' An empty search text is expected to remove nothing, even though String.Contains finds ""
        ' in every string.
        hList.RemoveIfContains(Files, "")
        Assert.Equal(2, Files.Count)

        Dim Empty As New List(Of String) From {" a ", "  ", "", "b"}
        ' With True the items are also trimmed: " a " becomes "a", and the blank and empty items
        ' are dropped.
        hList.RemoveEmptyStrings(Empty, True)
        Assert.Equal({"a", "b"}, Empty)

        Dim Known As New List(Of String) From {"a"}
        ' The check is case-sensitive: "a" is already there, so only "A" and "b" are appended, in
        ' order.
        hList.InsertStringIfNotThere({"a", "A", "b"}, Known)
        Assert.Equal({"a", "A", "b"}, Known)

        ' Nothing entries compare equal to each other, and order counts: the same items in another
        ' order are not the same content.
        Assert.True(hList.SameContentListOfString(New List(Of String) From {"a", Nothing}, New List(Of String) From {"a", Nothing}))
        Assert.False(hList.SameContentListOfString(New List(Of String) From {"a", "b"}, New List(Of String) From {"b", "a"}))
        Assert.False(hList.SameContentByteArray({1, 2}, {1, 3}))
    End Sub

    <Fact>
    Public Sub MostRecentListMovesToFrontAndCaps()
        Dim Recent As List(Of String) = Nothing
        ' A Nothing list comes back as an empty list, and a Nothing item adds nothing.
        hList.InsertStringToStrings(Nothing, Recent, 3)
        Assert.Empty(Recent)
        ' The newest item goes first and the list holds at most three. After a, b, c the list is
        ' c, b, a; " b " is trimmed and moved to the front, giving b, c, a; d then pushes a out,
        ' giving d, b, c.
        For Each Item In {"a", "b", "c", " b ", "d"}
            hList.InsertStringToStrings(Item, Recent, 3)
        Next
        Assert.Equal({"d", "b", "c"}, Recent)
        ' A cap of zero empties the list rather than keeping the new item.
        hList.InsertStringToStrings("e", Recent, 0)
        Assert.Empty(Recent)
    End Sub

    <Fact>
    Public Sub StringCollectionRoundTrip()
        Dim Collection = hList.StringsToCollection(New List(Of String) From {"x", "y"})
        ' Order survives the round trip. A Nothing collection read with False gives a single empty
        ' string, while an empty collection read with True gives no items.
        Assert.Equal({"x", "y"}, hList.StringsFromCollection(Collection, True))
        Assert.Equal({""}, hList.StringsFromCollection(Nothing, False))
        Assert.Empty(hList.StringsFromCollection(New StringCollection, True))
    End Sub

    <Fact>
    Public Sub ComboBoxFillAndRead()
        Dim Box As New ComboBox
        hList.FillComboBoxWithStrings(Box, New List(Of String) From {"one", "two"})
        ' Filling selects the first item. Filling with an empty list is expected to throw
        ' ArgumentOutOfRangeException.
        Assert.Equal(0, Box.SelectedIndex)
        Assert.Equal({"one", "two"}, hList.GetStringsFromCombobox(Box))
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() hList.FillComboBoxWithStrings(Box, New List(Of String)))
    End Sub

    <Fact>
    Public Sub TSVHasHeaderSeparatorAndSafeCells()
        Dim NL = Environment.NewLine
        Dim Rows As New List(Of Object) From {
            New Row With {.Name = "cell", .Count = 7, .Tags = New List(Of String) From {"p", "q"}},
            New Row With {.Name = "a" & vbTab & "b" & vbCrLf & "c", .Count = 12345}}
        ' Tags is excluded by name and -1 leaves cells uncut. Inside a cell, a tab becomes " ↔ "
        ' and each of CR and LF becomes " ↕ ", so a CRLF leaves two spaces between the two marks.
        Assert.Equal("Name" & vbTab & "Count" & NL & "cell" & vbTab & "7" & NL & "a ↔ b ↕  ↕ c" & vbTab & "12345" & NL,
                     hList.ListToTSV(Rows, True, True, {"Tags"}, -1, vbTab, ","))
        ' A cap of 3 cuts "cell" to "ce…", with the ellipsis counted in the three, as in
        ' hString.AtMostStart. The Tags items are joined by "|".
        Assert.Equal("Name;Count;Tags" & NL & "ce…;7;p|q" & NL, hList.ListToTSV(Rows.Take(1), True, True, Nothing, 3, ";", "|"))
        ' With False only Name, Row's one property, becomes a column; a cap of 0 leaves its cell
        ' empty.
        Assert.Equal("Name" & NL & NL, hList.ListToTSV(Rows.Take(1), True, False, Nothing, 0, ";", "|"))
        ' An empty list gives an empty string, without even a header row.
        Assert.Equal(String.Empty, hList.ListToTSV(New List(Of Object), True, True, Nothing, -1, vbTab, ","))
    End Sub

    <Fact>
    Public Sub FixedWidthPadsEachColumn()
        Dim Rows As New List(Of Object) From {New Row With {.Name = "Alexander", .Count = 7}, New Row With {.Name = Nothing, .Count = 123}}
        ' Each column is as wide as its longest cell: Name is 9 wide because of "Alexander", and
        ' Count is 5 because of its header. A space pad with False right-aligns the cells, Nothing
        ' shows as [Nothing], and CRLF separates rows with none after the last.
        Assert.Equal("     Name|Count" & vbCrLf & "Alexander|    7" & vbCrLf & "[Nothing]|  123",
                     hList.ListToFixedWidth(Rows, True, True, {"Tags"}, 0, "|", ",", " "c, False))
        ' With a cap of 4, "Alexander" becomes "Ale…", but the [Nothing] marker is not cut and
        ' keeps the column 9 wide. True left-aligns the cells, and the vbNullChar pad still comes
        ' out as spaces.
        Assert.Equal("Name     " & vbCrLf & "Ale…     " & vbCrLf & "[Nothing]",
                     hList.ListToFixedWidth(Rows, True, False, Nothing, 4, "|", ",", vbNullChar, True))
        Dim Tagged As New List(Of Object) From {
            New Row With {.Name = "a", .Tags = New List(Of String) From {"p", "q"}}, New Row With {.Name = "b", .Tags = New List(Of String)}}
        ' An empty Tags list gives an empty cell, padded to the width of 4 that the header "Tags"
        ' sets; "p" and "q" are joined by ",".
        Assert.Equal("Name|Tags" & vbCrLf & "a   |p,q " & vbCrLf & "b   |    ",
                     hList.ListToFixedWidth(Tagged, True, True, {"Count"}, 0, "|", ",", " "c, True))
    End Sub

End Class
