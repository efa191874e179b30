Imports System.Diagnostics

Public Class ReflectionTests

    ''' <summary>
    ''' Fixture with five public fields and two properties. The tests below expect them back in
    ''' declaration order. It covers an enum, a filled list, an empty list, a padded string, a
    ''' Nothing string and a non-string property.
    ''' </summary>
    Public Class Sample
        Public Level As EventLogEntryType = EventLogEntryType.Warning
        Public Items As New List(Of String) From {"x", "y"}
        Public None As List(Of String) = New List(Of String)
        Public Note As String = " padded "
        Public Missing As String
        Public Property Title As String = " T "
        Public Property Size As Integer = 3
    End Class

    ''' <summary>
    ''' Mixes a Const, a plain field, a read-only property and a settable property. This lets
    ''' trimming be checked on writable members only.
    ''' </summary>
    Public Class Fixed
        Public Const Kind As String = " k "
        Public Note As String = " n "
        Public ReadOnly Property Shown As String = " s "
        Public Property Title As String = " t "
    End Class

    <Fact>
    Public Sub NamesValuesAndSearch()
        Dim Item As New Sample
        ' Names come back in declaration order whether an instance or a Type is passed. Nothing as
        ' the exclusion list excludes none.
        Assert.Equal({"Level", "Items", "None", "Note", "Missing"}, hReflection.GetPublicFieldNames(Item, Nothing))
        Assert.Equal({"Level", "Note"}, hReflection.GetPublicFieldNames(GetType(Sample), {"Items", "None", "Missing"}))
        ' The second argument lists names to drop, so "Size" leaves only "Title".
        Assert.Equal({"Title"}, hReflection.GetPublicPropertyNames(Item, {"Size"}))
        Assert.Equal({"Title", "Size"}, hReflection.GetPublicPropertyNames(GetType(Sample), Nothing))
        Assert.Equal(3, hReflection.GetPublicPropertyValue(Item, "Size"))
        Assert.Equal(" padded ", hReflection.GetPublicFieldValue(Item, "Note"))
        ' Lookup ignores case, so "NOTE" resolves to the declared "Note". An unknown name yields
        ' String.Empty rather than Nothing.
        Assert.Equal("Note", hReflection.GetPublicFieldName(Item, "NOTE"))
        Assert.Equal(String.Empty, hReflection.GetPublicPropertyName(GetType(Sample), "Nope"))
        Dim Fields = hReflection.GetPublicFields(Item, {"Items", "None", "Missing"})
        ' Each entry carries Name and Value, and Value keeps its enum type rather than text.
        Assert.Equal({"Level", "Note"}, Fields.Select(Function(F) F.Name))
        Assert.Equal(EventLogEntryType.Warning, Fields(0).Value)
        Assert.Equal(2, hReflection.GetPublicProperties(Item, Nothing).Count)
        ' All five fields are counted, including the one holding Nothing.
        Assert.Equal(5, hReflection.GetPublicFieldValues(Item).Count)
        Assert.Equal({" T ", 3}, hReflection.GetPublicPropertyValues(Item).ToArray)
        ' Values are compared by their text: the enum Warning matches "Warning" and the Integer 3
        ' matches "3".
        Assert.True(hReflection.IsAFieldValueEqualTo(Item, "Warning"))
        Assert.True(hReflection.IsAPropertyValueEqualTo(Item, "3"))
        Assert.False(hReflection.IsAPropertyValueEqualTo(Item, "4"))
        Assert.True(hReflection.IsAFieldValueNothing(Item))
    End Sub

    <Fact>
    Public Sub InfoTextNamesEnumsAndIndexesLists()
        Dim NL = Environment.NewLine
        ' One "Name: value" per line, joined by NewLine with no trailing break. Lists expand to
        ' "Name index: item", an empty list prints [Empty] and Nothing prints [Nothing]. Values
        ' are not trimmed, so " padded " leaves two spaces after the colon.
        Assert.Equal("Level: Warning" & NL & "Items 0: x" & NL & "Items 1: y" & NL & "None: [Empty]" & NL &
                     "Note:  padded " & NL & "Missing: [Nothing]", hReflection.GetPublicFieldInfos(New Sample))
        Assert.Equal("Title:  T " & NL & "Size: 3", hReflection.GetPublicPropertyInfos(New Sample))
        ' A Nothing argument returns text naming the exception instead of throwing.
        Assert.Contains("Error: System.NullReferenceException", hReflection.GetPublicFieldInfos(Nothing))
    End Sub

    <Fact>
    Public Sub TrimFieldsAndProperties()
        ' Declared as Object so the assertions can read members by name through late binding.
        Dim Item As Object = New Sample
        ' With False, Nothing strings stay Nothing. With True, they become String.Empty.
        hReflection.TrimFieldsAndProperties(Item, False)
        Assert.Equal("padded", Item.Note)
        Assert.Equal("T", Item.Title)
        Assert.Null(Item.Missing)
        hReflection.TrimFieldsAndProperties(Item, True)
        Assert.Equal(String.Empty, Item.Missing)
        Dim WithFixed As Object = New Fixed
        hReflection.TrimFieldsAndProperties(WithFixed, True)
        ' The read-only property keeps its spaces, while the field and the settable property are
        ' trimmed.
        Assert.Equal({"n", " s ", "t"}, {WithFixed.Note, WithFixed.Shown, WithFixed.Title})
    End Sub

End Class
