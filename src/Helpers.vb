''' <summary>
''' Returns an enum's names paired by index with their values as anonymous objects sorted by name,
''' and queues an item to be added to a collection on the application dispatcher without waiting.
''' </summary>
Module Helpers
    Public Function GetEnum(Of T)() As IEnumerable(Of Object)
        Dim type = GetType(T)
        Dim names() As String = [Enum].GetNames(type)
        Dim values As Array = [Enum].GetValues(type)

        Return Enumerable.Range(0, names.Length).Select(Function(i) New With {Key .Name = names(i), Key .Value = values.GetValue(i)}).OrderBy(Function(pair) pair.Name)
    End Function

    Public Sub AddOnUI(Of T)(collection As ICollection(Of T), item As T)
        Dim action As Action(Of T) = AddressOf collection.Add
        Windows.Application.Current.Dispatcher.BeginInvoke(action, item)
    End Sub
End Module
