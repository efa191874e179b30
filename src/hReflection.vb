Imports System.Reflection

Public Class hReflection

  ''' <summary>
  ''' Returns True as soon as one public field, instance or static, has a non-Nothing value whose
  ''' ToString matches Value exactly and case-sensitively. Fields holding Nothing are skipped, so a
  ''' Value of Nothing or empty never matches them. A type with no public fields returns False.
  ''' </summary>
  Public Shared Function IsAFieldValueEqualTo([Object] As Object, Value As String) As Boolean

    Dim Fields() As FieldInfo = [Object].GetType.GetFields

    For Each Field In Fields

      Dim FieldValue As Object = Field.GetValue([Object])

      If FieldValue Is Nothing = False Then
        If FieldValue.ToString = Value Then Return True
      End If

    Next

    Return False

  End Function

  ''' <summary>
  ''' Same test as IsAFieldValueEqualTo, but over public properties. Each property's getter is run
  ''' to read its value, so any side effects of a getter take place during the scan.
  ''' </summary>
  Public Shared Function IsAPropertyValueEqualTo([Object] As Object, Value As String) As Boolean

    Dim Props() As PropertyInfo = [Object].GetType.GetProperties

    For Each Prop In Props

      Dim PropertyValue As Object = Prop.GetValue([Object])

      If PropertyValue Is Nothing = False Then
        If PropertyValue.ToString = Value Then Return True
      End If

    Next

    Return False

  End Function

  ''' <summary>returns Object.GetType().GetField(FieldName).GetValue(Object) </summary>
  Public Shared Function GetPublicFieldValue([Object] As Object, FieldName As String) As Object

    ' FieldName must match the field name exactly, including case. An unknown name makes GetField
    ' return Nothing, and the chained GetValue call then throws a NullReferenceException.
    Return [Object].GetType().GetField(FieldName).GetValue([Object])

  End Function

  Public Shared Function GetPublicPropertyValue([Object] As Object, PropName As String) As Object

    ' Same lookup as GetPublicFieldValue, for a property. PropName is case-sensitive, and an
    ' unknown name throws a NullReferenceException on the GetValue call.
    Return [Object].GetType().GetProperty(PropName).GetValue([Object])

  End Function

  ''' <summary> returns Name of Field or string.empty </summary>
  Public Shared Function GetPublicFieldName([Object] As Object, FieldName As String) As String

    Dim Fields() As FieldInfo = [Object].GetType.GetFields

    For Each Field In Fields
      ' The comparison ignores case, and the field's declared spelling is returned. For example,
      ' asking for "username" on a type that declares UserName returns "UserName". This lets
      ' loosely typed input be mapped to the exact name that GetPublicFieldValue requires.
      If String.Compare(Field.Name, FieldName, True) = 0 Then Return Field.Name
    Next

    Return String.Empty

  End Function

  ''' <summary>
  ''' Overload for callers that hold only a Type and no instance. It resolves names in the same
  ''' case-insensitive way as the instance overload.
  ''' </summary>
  Public Shared Function GetPublicFieldName([Object] As Type, FieldName As String) As String

    Dim Fields() As FieldInfo = [Object].GetFields

    For Each Field In Fields
      If String.Compare(Field.Name, FieldName, True) = 0 Then Return Field.Name
    Next

    Return String.Empty

  End Function

  ''' <summary> returns Name of Property or String.Empty</summary>
  Public Shared Function GetPublicPropertyName([Object] As Object, PropName As String) As String

    Dim Props() As PropertyInfo = [Object].GetType.GetProperties

    For Each Prop In Props
      ' Case-insensitive match that returns the property's declared spelling. For example, "id"
      ' becomes "ID" if the type declares ID.
      If String.Compare(Prop.Name, PropName, True) = 0 Then Return Prop.Name
    Next

    Return String.Empty

  End Function

  Public Shared Function GetPublicPropertyName([Object] As Type, PropName As String) As String

    Dim Props() As PropertyInfo = [Object].GetProperties

    For Each Prop In Props
      If String.Compare(Prop.Name, PropName, True) = 0 Then Return Prop.Name
    Next

    Return String.Empty

  End Function

  ''' <summary> returns List(of NameValueClass) </summary>
  Public Shared Function GetPublicFields([Object] As Object, Ignore() As String) As List(Of NameValueClass)

    ' Builds one name/value pair per public field whose name passes the Ignore filter, in the
    ' order that GetFields returns them.
    Dim ToReturn As New List(Of NameValueClass)
    Dim Fields() As FieldInfo = [Object].GetType.GetFields

    For Each Field In Fields
      If hString.IsInList(Field.Name, Ignore, False) = False Then
        ' The field is looked up again by name before its value is read. This yields the same
        ' field as the one in the loop.
        ToReturn.Add(New NameValueClass(Field.Name, [Object].GetType.GetField(Field.Name).GetValue([Object])))
      End If
    Next

    Return ToReturn

  End Function


  ''' <summary> returns List(of NameValueClass) </summary>
  Public Shared Function GetPublicProperties([Object] As Object, Ignore() As String) As List(Of NameValueClass)

    Dim ToReturn As New List(Of NameValueClass)
    Dim Props() As PropertyInfo = [Object].GetType.GetProperties

    For Each Prop In Props
      If hString.IsInList(Prop.Name, Ignore, False) = False Then
        ToReturn.Add(New NameValueClass(Prop.Name, [Object].GetType.GetProperty(Prop.Name).GetValue([Object])))
      End If
    Next

    Return ToReturn

  End Function


  ''' <summary>
  ''' Returns True as soon as any public field holds Nothing. Value-type fields are boxed when read
  ''' and are never Nothing, so only reference-type fields can trigger True. A type with no public
  ''' fields returns False.
  ''' </summary>
  Public Shared Function IsAFieldValueNothing([Object] As Object) As Boolean

    Dim Fields() As FieldInfo = [Object].GetType.GetFields

    For Each Field In Fields
      If Field.GetValue([Object]) Is Nothing Then Return True
    Next

    Return False

  End Function

  ''' <summary> returns string with %Name Of Field%:%Value Of Field%, for all fields, System.Collections.ICollection are handled</summary>
  Public Shared Function GetPublicFieldInfos([Object] As Object) As String

    ' Writes one "Name: value" line per field and one "Name i: item" line per list or array
    ' element. Any exception stops the scan and appends an "Error:" block after the text gathered
    ' so far, so the caller always gets a string back.
    Dim StringBuilder As New System.Text.StringBuilder(256)

    Try
      Dim Fields() As FieldInfo = [Object].GetType.GetFields
      Dim Index As Integer
      Dim Field As FieldInfo
      Dim IListIndex As Integer
      Dim IListItem As Object

      For Index = 0 To Fields.Length - 1
        Field = Fields(Index)

        If Field.GetValue([Object]) Is Nothing Then
          StringBuilder.Append(Field.Name)
          StringBuilder.Append(": ")
          StringBuilder.AppendLine("[Nothing]")
        Else
          ' Uses hList.IsListOrArray to decide whether the value is written as a whole or
          ' enumerated item by item.
          If hList.IsListOrArray(Field.GetValue([Object]).GetType) = False Then
            StringBuilder.Append(Field.Name)
            StringBuilder.Append(": ")
            ' Enum types derive directly from System.Enum, so this test catches enum fields. Their
            ' value goes through CInt to hEnums.GetValueNames, and a value that does not fit in an
            ' Integer throws and ends in the catch block.
            If Field.GetValue([Object]).GetType.BaseType Is GetType([Enum]) Then
              StringBuilder.AppendLine(hEnums.GetValueNames(Field.GetValue([Object]).GetType, CInt(Field.GetValue([Object]))))
            Else
              StringBuilder.AppendLine(Field.GetValue([Object]).ToString)
            End If
          Else
            ' The counter starts at -1 and is raised before it is used, so the first item is
            ' written as index 0. If it is still -1 after the loop, the collection yielded no
            ' items.
            IListIndex = -1
            For Each IListItem In CType(Field.GetValue([Object]), Collections.IEnumerable)
              IListIndex += 1
              StringBuilder.Append(Field.Name)
              StringBuilder.Append(" ")
              StringBuilder.Append(IListIndex.ToString)
              StringBuilder.Append(": ")
              StringBuilder.AppendLine(IListItem.ToString)
            Next
            ' An empty collection still gets one line, for example "Items: [Empty]", so every
            ' field appears in the output.
            If IListIndex < 0 Then ' field value was List But list was empty
              StringBuilder.Append(Field.Name)
              StringBuilder.Append(": ")
              StringBuilder.AppendLine("[Empty]")
            End If
          End If
        End If
      Next

    Catch ex As Exception
      ' The error text starts on a new line so it does not run into a partially written entry.
      StringBuilder.AppendLine()
      StringBuilder.Append("Error: ")
      StringBuilder.AppendLine(ex.ToString)
    End Try

    ' TrimEnd removes the line break that AppendLine adds after the last entry.
    Return StringBuilder.ToString.TrimEnd()

  End Function

  ''' <summary> returns string with %Name Of Property%:%Value Of Property%, for all properties, System.Collections.ICollection are handled </summary>
  Public Shared Function GetPublicPropertyInfos([Object] As Object) As String

    Dim StringBuilder As New System.Text.StringBuilder(256)

    Try
      Dim Props() As PropertyInfo = [Object].GetType.GetProperties
      Dim Index As Integer
      Dim Prop As PropertyInfo
      Dim IListIndex As Integer
      Dim IListItem As Object

      For Index = 0 To Props.Length - 1
        Prop = Props(Index)
        ' Without this skip, calling GetValue with no index arguments on an indexer would throw
        ' and send the whole method into the catch block.
        If Prop.GetIndexParameters.Length > 0 Then Continue For ' An indexer, such as a list's Item, has no single value.
        If Prop.GetValue([Object]) Is Nothing Then
          StringBuilder.Append(Prop.Name)
          StringBuilder.Append(": ")
          StringBuilder.AppendLine("[Nothing]")
        Else
          If hList.IsListOrArray(Prop.GetValue([Object]).GetType) = False Then
            StringBuilder.Append(Prop.Name)
            StringBuilder.Append(": ")
            StringBuilder.AppendLine(Prop.GetValue([Object]).ToString)
          Else ' Ilist, array
            ' The counter starts at 0 and is raised after its number is written, so numbering
            ' still begins at 0. Unlike the field version, an empty collection writes no line at
            ' all. Enum values are written with their plain ToString.
            IListIndex = 0
            For Each IListItem In CType(Prop.GetValue([Object]), Collections.IEnumerable)
              StringBuilder.Append(Prop.Name)
              StringBuilder.Append(" ")
              StringBuilder.Append(IListIndex.ToString)
              IListIndex += 1
              StringBuilder.Append(": ")
              StringBuilder.AppendLine(IListItem.ToString)
            Next
          End If
        End If
      Next
    Catch ex As Exception
      StringBuilder.AppendLine()
      StringBuilder.Append("Error: ")
      StringBuilder.AppendLine(ex.ToString)
    End Try

    Return StringBuilder.ToString.TrimEnd()


  End Function

  ''' <summary>
  ''' Returns the public field names that hString.IsInList does not find in Ignore, in GetFields
  ''' order.
  ''' </summary>
  Public Shared Function GetPublicFieldNames([Object] As Object, Ignore() As String) As List(Of String)

    Dim ToReturn As New List(Of String)
    Dim Fields() As FieldInfo = [Object].GetType.GetFields
    For Each Field In Fields
      If hString.IsInList(Field.Name, Ignore, False) = False Then
        ToReturn.Add(Field.Name)
      End If
    Next
    Return ToReturn

  End Function

  ''' <summary>
  ''' Type-based overload, usable when no instance exists.
  ''' </summary>
  Public Shared Function GetPublicFieldNames([Object] As Type, Ignore() As String) As List(Of String)

    Dim ToReturn As New List(Of String)
    Dim Fields() As FieldInfo = [Object].GetFields
    For Each Field In Fields
      If hString.IsInList(Field.Name, Ignore, False) = False Then
        ToReturn.Add(Field.Name)
      End If
    Next
    Return ToReturn

  End Function

  ''' <summary>
  ''' Values are returned in GetFields order, with Nothing included, so index i lines up with the
  ''' i-th name from GetPublicFieldNames called with an empty Ignore list.
  ''' </summary>
  Public Shared Function GetPublicFieldValues([Object] As Object) As List(Of Object)

    Dim ToReturn As New List(Of Object)
    Dim Fields() As FieldInfo = [Object].GetType.GetFields
    For Each Field In Fields
      ToReturn.Add(Field.GetValue([Object]))
    Next
    Return ToReturn

  End Function

  ''' <summary>
  ''' Same filter as GetPublicFieldNames, applied to public properties.
  ''' </summary>
  Public Shared Function GetPublicPropertyNames([Object] As Object, Ignore() As String) As List(Of String)

    Dim ToReturn As New List(Of String)
    Dim Props() As PropertyInfo = [Object].GetType.GetProperties
    For Each Prop In Props
      If hString.IsInList(Prop.Name, Ignore, False) = False Then
        ToReturn.Add(Prop.Name)
      End If
    Next
    Return ToReturn

  End Function

  Public Shared Function GetPublicPropertyNames([Object] As Type, Ignore() As String) As List(Of String)

    Dim ToReturn As New List(Of String)
    Dim Props() As PropertyInfo = [Object].GetProperties
    For Each Prop In Props
      If hString.IsInList(Prop.Name, Ignore, False) = False Then
        ToReturn.Add(Prop.Name)
      End If
    Next
    Return ToReturn

  End Function

  ''' <summary>
  ''' Values are returned in GetProperties order. Each getter is invoked once.
  ''' </summary>
  Public Shared Function GetPublicPropertyValues([Object] As Object) As List(Of Object)

    Dim ToReturn As New List(Of Object)
    Dim Props() As PropertyInfo = [Object].GetType.GetProperties
    For Each Prop In Props
      ToReturn.Add(Prop.GetValue([Object]))
    Next
    Return ToReturn

  End Function

  ''' <summary> Trims all writable string properties and fields, sets Nothing to String.Empty if NothingToEmpty </summary>
  Public Shared Sub TrimFieldsAndProperties(ByRef [Object] As Object, NothingToEmpty As Boolean)

    Dim Fields() As FieldInfo = [Object].GetType.GetFields
    Dim FieldIndex As Integer
    Dim Field As FieldInfo
    Dim FieldValue As String

    For FieldIndex = 0 To Fields.Length - 1
      Field = Fields(FieldIndex)
      ' Only String fields are touched. Const fields are literals and cannot be set through
      ' SetValue, so they are excluded.
      If Field.FieldType.Equals(GetType(String)) AndAlso Not Field.IsLiteral Then
        FieldValue = CStr(Field.GetValue([Object]))
        If FieldValue Is Nothing Then
          If NothingToEmpty Then Field.SetValue([Object], String.Empty)
        Else
          ' Stores the trimmed text back into the field. For example, "  abc " becomes "abc".
          Field.SetValue([Object], FieldValue.Trim)
        End If
      End If
    Next

    Dim Props() As PropertyInfo = [Object].GetType.GetProperties
    Dim PropIndex As Integer
    Dim Prop As PropertyInfo
    Dim PropValue As String

    For PropIndex = 0 To Props.Length - 1
      Prop = Props(PropIndex)
      ' Properties without a setter are skipped because SetValue would fail on them. The getter is
      ' still called to read the current text.
      If Prop.PropertyType.Equals(GetType(String)) AndAlso Prop.CanWrite Then
        PropValue = CStr(Prop.GetValue([Object]))
        If PropValue Is Nothing Then
          If NothingToEmpty Then Prop.SetValue([Object], String.Empty)
        Else
          Prop.SetValue([Object], PropValue.Trim)
        End If
      End If
    Next

  End Sub

  ''' <summary>
  ''' Holds a member name and the value read from it, as produced by GetPublicFields and
  ''' GetPublicProperties.
  ''' </summary>
  Public Class NameValueClass

    Public Name As String
    Public Value As Object

    Public Sub New(Name As String, Value As Object)
      Me.Name = Name
      Me.Value = Value
    End Sub

  End Class

End Class
