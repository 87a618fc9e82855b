Imports Xunit

''' <summary>
''' Tests drive the collection only through late binding, so each member name and argument order
''' must match what the registered COM class exposes.
''' </summary>
Public Class WmarrayTests
    ''' <summary>
    ''' Builds four entries with keys 3,1,2,1 and key2 values 0.5,1.0,0.0,0.0. Entry "d" repeats key
    ''' 1 of "a" and key2 0.0 of "b", so both duplicate flags must be on, but every key pair stays
    ''' distinct.
    ''' </summary>
    Private Function filled() As Object
        Dim a As Object = CreateObject("cylaTro.c_wmarray")
        a.allowMultipleKeys = True
        a.allowMultipleKeys2 = True
        a.Add("c", 3, 0.5)
        a.Add("a", 1, 1.0)
        a.Add("b", 2, 0.0)
        a.Add("d", 1, 0.0)
        Return a
    End Function

    <Fact>
    Public Sub AddsLooksUpChangesAndSorts()
        Dim a As Object = CreateObject("cylaTro.c_wmarray")
        ' Add with no key returns 0 and stores a Long key 0, which is why the sorted keys begin
        ' with 0L.
        Assert.Equal(0, a.Add("first"))
        Assert.Equal(20, a.Add("b", 20, 2.0))
        a.Add("a", 10, 1.0)
        Assert.Equal(3, a.count)
        Assert.Equal("a", a.itemByKey(10))
        Assert.Equal("b", a.itemByKey2(2.0))
        Assert.Equal("a", a.itemByKeyPair(10, 1.0))
        ' Indexes follow insertion order (first, b, a), so key 10 is at 2, and a missing key gives
        ' -1 rather than raising.
        Assert.Equal(2, a.keyIndex(10))
        Assert.Equal(-1, a.keyIndex(99))
        Assert.True(a.keyExists(20) And a.key2Exists(1.0) And a.keyPairExists(20, 2.0))
        Assert.False(a.keyPairExists(20, 1.0))
        Assert.Equal(10, a.keyAtIndex(2))
        Assert.Equal(2.0, a.key2AtIndex(1))
        ' SetByKey returns the item it replaced.
        Assert.Equal("b", a.SetByKey("B", 20))
        Assert.True(a.sortByKey())
        Assert.Equal(New Object() {0L, 10, 20}, a.keys)
        Assert.Equal(New Object() {"first", "a", "B"}, New Object() {a.itemByIndex(0), a.itemByIndex(1), a.itemByIndex(2)})
        Assert.Equal("a", a.RemoveByKey(10))
        Assert.Equal(New Object() {0L, 20}, a.keys)
    End Sub

    <Fact>
    Public Sub DuplicateKeysFollowTheirRules()
        Dim a As Object = CreateObject("cylaTro.c_wmarray")
        a.Add("x", 1, 0.5)
        ' Duplicates are refused by default, and the error message text is what these checks match
        ' on.
        Assert.Contains("Key Exists", Assert.ThrowsAny(Of Exception)(Sub() a.Add("y", 1, 0.7)).Message)
        a.allowMultipleKeys = True
        a.Add("y", 1, 0.7)
        ' Allowing duplicate keys does not allow duplicate key2 values, so key2 0.5 still raises
        ' "Key Exists".
        Assert.Contains("Key Exists", Assert.ThrowsAny(Of Exception)(Sub() a.Add("z", 2, 0.5)).Message)
        a.allowMultipleKeys2 = True
        ' With both flags on, an identical key and key2 together still raises until
        ' allowMultipleKeyPairs is set.
        Assert.Contains("Key Pair Exists", Assert.ThrowsAny(Of Exception)(Sub() a.Add("z", 1, 0.5)).Message)
        a.allowMultipleKeyPairs = True
        a.Add("z", 1, 0.5)
        Assert.Equal(3, a.count)
        ' Returns key2 values in insertion order for every entry with key 1, or Null when no entry
        ' has the key.
        Assert.Equal(New Object() {0.5, 0.7, 0.5}, a.keys2ForKey(1))
        Assert.Null(a.keys2ForKey(9))
        ' An item without key2 does not hide a text key2 that exists.
        Dim t As Object = CreateObject("cylaTro.c_wmarray")
        t.Add("x", 1)
        t.Add("y", 2, "t")
        Assert.Contains("Key Exists", Assert.ThrowsAny(Of Exception)(Sub() t.Add("z", 3, "t")).Message)
    End Sub

    <Fact>
    Public Sub ItemByIndexRaisesForAMissingIndex()
        Dim a As Object = CreateObject("cylaTro.c_wmarray")
        a.Add("x", 1)
        Assert.Contains("Index Does Not Exist", Assert.ThrowsAny(Of Exception)(Function() a.itemByIndex(11)).Message)
    End Sub

    <Fact>
    Public Sub KeysCanBeUniqueAndSortedWithoutChangingTheStore()
        Dim a As Object = filled()
        Assert.Equal(New Object() {3, 1, 2, 1}, a.keys)
        ' True removes duplicates, keeping first occurrences; a second True also sorts. Neither
        ' changes stored order, as keyAtIndex(0) shows.
        Assert.Equal(New Object() {3, 1, 2}, a.keys(True))
        Assert.Equal(New Object() {1, 2, 3}, a.keys(True, True))
        Assert.Equal(New Object() {0.5, 1.0, 0.0, 0.0}, a.keys2)
        Assert.Equal(3, a.keyAtIndex(0))
        Assert.Empty(CreateObject("cylaTro.c_wmarray").keys(True, True))
    End Sub

    <Fact>
    Public Sub SortsByEitherKeyBothKeysOrItem()
        Dim a As Object = filled()
        a.sortByKey2()
        Assert.Equal(New Object() {0.0, 0.0, 0.5, 1.0}, a.keys2)
        ' Descending applies to both levels: key 1 ties end up as key2 1.0 then 0.0.
        a.sort(1, 2, False)
        Assert.Equal(New Object() {3, 2, 1, 1}, a.keys)
        Assert.Equal(New Object() {0.5, 0.0, 1.0, 0.0}, a.keys2)
        ' Ascending by key2 then key: 0.0 gives d(1) before b(2), then c(3), then a(1).
        a.sort(2, 1)
        Assert.Equal(New Object() {1, 2, 3, 1}, a.keys)
        ' Sorting by item carries the keys along, so "d" keeps key 1 and key2 0.0.
        Assert.True(a.sortByItem(False))
        Assert.Equal("d", a.itemByIndex(0))
        Assert.Equal(1, a.keyAtIndex(0))
        Assert.Equal(0.0, a.key2AtIndex(0))
    End Sub

    <Fact>
    Public Sub RemovesAndShrinks()
        Dim a As Object = filled()
        Assert.Equal("a", a.RemoveByKeyPair(1, 1.0))
        Assert.Equal("c", a.RemoveAtIndex(0))
        Assert.Equal(New Object() {2, 1}, a.keys)
        ' Both setters return the old item.
        Assert.Equal("d", a.SetByKeyPair("D", 1, 0.0))
        Assert.Equal("b", a.SetByIndex("B", 0))
        a.finalizeSize()
        Assert.Equal(New Object() {"B", "D"}, a.items)
    End Sub

    <Fact>
    Public Sub StoresACopyOfAnArray()
        Dim a As Object = CreateObject("cylaTro.c_wmarray")
        Dim row(2) As Double
        row(1) = 1
        a.Add(row, 1)
        row(1) = 2
        a.Add(row, 2)
        ' Add and SetByKey both keep a copy, so changing row afterwards leaves the stored values
        ' at 2.0.
        a.SetByKey(row, 1)
        row(1) = 3
        Assert.Equal(2.0, a.itemByKey(1)(1))
        Assert.Equal(2.0, a.itemByKey(2)(1))
    End Sub
End Class
