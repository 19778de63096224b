' Stand-in for the server's cache table IOME.itemtable, written from its callers in src/Cache.vb.
' One table per database lives in the ASP.NET cache.
' - Keys are ArrayLists (a name, then the arguments), compared part by part by their text (the form Cache.vb
'   saves them in, so keys read back by loadCache match the live ones).
' - Id dependencies: an entry depends on every id (a 32-digit hex string) found in its key or its value
'   (a string, the attributes and texts of an XML value, the members of a list value). RemoveAllItems(id)
'   drops every entry that depends on id; Dependencies lists the ids, Dependencies(id) the keys of an id.
' - SetItem, Remove and RemoveAllItems return True when an entry that was there before is replaced or
'   dropped: what Cache.vb then marks its saved copies stale for.
' - withinlocker runs a function under the table's lock (every member takes the same lock).
Imports System.Collections
Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports System.Xml

Namespace IOME

    Public Delegate Function LockedFunction(ByVal args As Object) As Object

    Public Class itemtable

        Private Class Entry
            Public Value As Object
            Public Ids As List(Of String)
        End Class

        Private Class KeyComparer
            Implements IEqualityComparer(Of ArrayList)

            Public Overloads Function Equals(ByVal x As ArrayList, ByVal y As ArrayList) As Boolean Implements IEqualityComparer(Of ArrayList).Equals
                If x.Count <> y.Count Then Return False
                For i As Integer = 0 To x.Count - 1
                    If Not String.Equals(partText(x(i)), partText(y(i)), StringComparison.Ordinal) Then Return False
                Next
                Return True
            End Function

            Public Overloads Function GetHashCode(ByVal key As ArrayList) As Integer Implements IEqualityComparer(Of ArrayList).GetHashCode
                Dim h As Integer = key.Count
                For Each part As Object In key
                    h = (h << 5) Xor (h >> 27) Xor partText(part).GetHashCode()
                Next
                Return h
            End Function
        End Class

        Private Shared ReadOnly idPattern As New Regex("^[0-9A-Fa-f]{32}$")
        Private ReadOnly locker As New Object()
        Private ReadOnly table As New Dictionary(Of ArrayList, Entry)(New KeyComparer())
        Private ReadOnly depends As New Dictionary(Of String, List(Of ArrayList))(StringComparer.OrdinalIgnoreCase)

        Public Sub New()
        End Sub

        Private Shared Function partText(ByVal part As Object) As String
            If part Is Nothing Then Return ""
            Return CType(part, String)
        End Function

        Private Shared Sub collectIds(ByVal o As Object, ByVal ids As List(Of String))
            If o Is Nothing Then Return
            If TypeOf o Is String Then
                Dim s As String = CStr(o).Trim()
                If idPattern.IsMatch(s) AndAlso Not ids.Contains(s.ToUpperInvariant()) Then ids.Add(s.ToUpperInvariant())
            ElseIf TypeOf o Is XmlNode Then
                Dim n As XmlNode = CType(o, XmlNode)
                If n.Attributes IsNot Nothing Then
                    For Each a As XmlAttribute In n.Attributes
                        collectIds(a.Value, ids)
                    Next
                End If
                If TypeOf n Is XmlCharacterData Then collectIds(n.Value, ids)
                For Each child As XmlNode In n.ChildNodes
                    collectIds(child, ids)
                Next
            ElseIf TypeOf o Is IEnumerable Then
                For Each member As Object In CType(o, IEnumerable)
                    collectIds(member, ids)
                Next
            End If
        End Sub

        Private Sub drop(ByVal key As ArrayList)
            Dim e As Entry = table(key)
            For Each id As String In e.Ids
                Dim keys As List(Of ArrayList) = depends(id)
                Dim comparer As New KeyComparer()
                keys.RemoveAll(Function(k) comparer.Equals(k, key))
                If keys.Count = 0 Then depends.Remove(id)
            Next
            table.Remove(key)
        End Sub

        Public Function ContainsKey(ByVal key As ArrayList) As Boolean
            SyncLock locker
                Return table.ContainsKey(key)
            End SyncLock
        End Function

        Public Function GetItem(ByVal key As ArrayList) As Object
            SyncLock locker
                Dim e As Entry = Nothing
                If table.TryGetValue(key, e) Then Return e.Value
                Return Nothing
            End SyncLock
        End Function

        Public Function SetItem(ByVal key As ArrayList, ByVal value As Object) As Boolean
            SyncLock locker
                Dim k As New ArrayList(key)
                Dim existed As Boolean = table.ContainsKey(k)
                If existed Then drop(k)
                Dim e As New Entry()
                e.Value = value
                e.Ids = New List(Of String)
                collectIds(k, e.Ids)
                collectIds(value, e.Ids)
                table(k) = e
                For Each id As String In e.Ids
                    If Not depends.ContainsKey(id) Then depends(id) = New List(Of ArrayList)
                    depends(id).Add(k)
                Next
                Return existed
            End SyncLock
        End Function

        Public Function Remove(ByVal key As ArrayList) As Boolean
            SyncLock locker
                If Not table.ContainsKey(key) Then Return False
                drop(key)
                Return True
            End SyncLock
        End Function

        Public Function RemoveAllItems(ByVal id As String) As Boolean
            SyncLock locker
                If id Is Nothing OrElse Not depends.ContainsKey(id) Then Return False
                For Each k As ArrayList In depends(id).ToArray()
                    If table.ContainsKey(k) Then drop(k)
                Next
                Return True
            End SyncLock
        End Function

        Public Sub Clear()
            SyncLock locker
                table.Clear()
                depends.Clear()
            End SyncLock
        End Sub

        Public Function DescribeKey(ByVal key As ArrayList) As String
            Dim parts As New List(Of String)
            For Each part As Object In key
                parts.Add(partText(part))
            Next
            Return "[" & String.Join(", ", parts.ToArray()) & "]"
        End Function

        Public Function Keys() As ArrayList
            SyncLock locker
                Return New ArrayList(table.Keys)
            End SyncLock
        End Function

        ' The ids entries depend on.
        Public ReadOnly Property Dependencies() As ArrayList
            Get
                SyncLock locker
                    Return New ArrayList(depends.Keys)
                End SyncLock
            End Get
        End Property

        ' The keys of the entries that depend on id.
        Public ReadOnly Property Dependencies(ByVal id As String) As ArrayList
            Get
                SyncLock locker
                    Dim keys As List(Of ArrayList) = Nothing
                    If id IsNot Nothing AndAlso depends.TryGetValue(id, keys) Then Return New ArrayList(keys)
                    Return New ArrayList()
                End SyncLock
            End Get
        End Property

        Public Function withinlocker(ByVal fcn As LockedFunction, ByVal args As Object) As Object
            SyncLock locker
                Return fcn(args)
            End SyncLock
        End Function
    End Class

End Namespace
