' Keeps three parallel arrays (primary key, second key, data) where one index is one entry, and
' exposes them to COM callers. nKeys marks the last used slot and is -1 while empty; every scan
' runs from 0 to nKeys, so spare capacity beyond it is ignored. Add applies the duplicate checks
' chosen by the allow flags, grows the arrays in steps of dimStepSize and stores the entry.
' Lookups, replacements and removals scan in stored order, and removal shifts later entries down.
' The sort routines swap all three arrays together so that entries stay aligned, and finalizeSize
' trims capacity down to count.
Imports System.Runtime.InteropServices

''' <summary>
''' AutoDual exposes the public members to COM clients through a dual interface, and the Guid and
''' ProgId identify the class when it is registered.
''' </summary>
<Guid("AAB2467F-7889-4828-A30D-4AA0CC2FA05B"), ClassInterface(ClassInterfaceType.AutoDual), ProgId("cylaTro.c_wmarray")>
Public Class c_wmarray

    ''' <summary>
    ''' Error descriptions paired with the codes below; Add appends the offending key text to them
    ''' before raising.
    ''' </summary>
    Private Const WMA_ErrDescInvalidKey = "Invalid Key"
    Private Const WMA_ErrDescKeyExists = "Key Exists"
    Private Const WMA_ErrDescKeyPairExists = "Key Pair Exists"
    Private Const WMA_ErrDescInvalidIndex = "Index Does Not Exist"

    'Error Values
    Enum WMA_ErrorConstants
        ''' <summary>
        ''' Passed as the error number to Err.Raise, so COM and late-bound callers can tell the
        ''' failures apart.
        ''' </summary>
        WMA_ErrInvalidKey = &H80042711
        WMA_ErrKeyExists = &H80042712
        WMA_ErrKeyPairExists = &H80042713
        WMA_ErrInvalidIndex = &H80042714
    End Enum

    ''' <summary>
    ''' Growth step applied by New; callers may change it through dimStepSize.
    ''' </summary>
    Private Const WMA_DefaultDimStepSize As Long = 10

    ''' <summary>
    ''' Upper index in use, not a count; count adds one, so -1 means empty and 0 means one entry.
    ''' </summary>
    Private nKeys As Long = -1

    ''' <summary>
    ''' Add rounds capacity up to a multiple of this and RemoveAtIndex rounds down toward one; it is
    ''' a divisor in both, so keep it above zero.
    ''' </summary>
    Private p_dimStepSize As Long 'dimension the array in special increments for better performance
    Public Property dimStepSize() As Long
        Get
            dimStepSize = p_dimStepSize
        End Get
        Set(ByVal value As Long)
            p_dimStepSize = value
        End Set
    End Property
    'start private key/data arrays
    Private p_keys() As Object
    ''' <summary>
    ''' Holds False for entries added without a second key, so False is what keys2 and the key2
    ''' lookups see for them.
    ''' </summary>
    Private p_keys2() As Object
    Private p_data() As Object
    'end private key/data arrays

    Private p_allowMultipleKeys = False
    ''' <summary>
    ''' When False, Add raises WMA_ErrKeyExists if the primary key already appears in any entry.
    ''' </summary>
    Public Property allowMultipleKeys() As Boolean
        Get
            allowMultipleKeys = p_allowMultipleKeys
        End Get
        Set(ByVal value As Boolean)
            p_allowMultipleKeys = value
        End Set
    End Property

    ''' <summary>
    ''' When False, a repeated second key raises the same WMA_ErrKeyExists code, and the message
    ''' shows the primary key, not the second one.
    ''' </summary>
    Private p_allowMultipleKeys2 = False
    Public Property allowMultipleKeys2() As Boolean
        Get
            allowMultipleKeys2 = p_allowMultipleKeys2
        End Get
        Set(ByVal value As Boolean)
            p_allowMultipleKeys2 = value
        End Set
    End Property


    ''' <summary>
    ''' Untyped and without an initializer, so it starts as Nothing, which the Boolean property
    ''' reads as False.
    ''' </summary>
    Private p_allowMultipleKeyPairs
    Public Property allowMultipleKeyPairs() As Boolean
        Get
            allowMultipleKeyPairs = p_allowMultipleKeyPairs
        End Get
        Set(ByVal value As Boolean)
            p_allowMultipleKeyPairs = value
        End Set
    End Property

    ''' <summary>
    ''' Counts entries in use, not allocated slots.
    ''' </summary>
    Public ReadOnly Property count() As Integer
        Get
            count = nKeys + 1
        End Get
    End Property

    Private Function isArrayEmpty(ByRef myArray) As Boolean
        '*
        '* FUNCTION
        '*  isArrayEmpty(myArray) As Boolean
        '*
        '* DESCRIPTION
        '*  Indicates if the given array is empty of data.
        '*
        '* ARGUMENTS
        '*  The array to be tested.
        '*
        '* RETURN VALUE
        '*  Returns True of False to indicate if the passed array is empty or not.
        '*
        '*/

        Dim dim_idx As Long = -1

        ' Under Resume Next, UBound on an unassigned array raises and leaves a nonzero Err.Number
        ' in dim_idx; on success Err.Number is 0. A zero-length array, such as one declared with
        ' bound -1, raises nothing and so counts as not empty.
        On Error Resume Next
        dim_idx = UBound(myArray)
        dim_idx = Err.Number
        On Error GoTo 0

        ' Any nonzero error number converts to True.
        If dim_idx Then isArrayEmpty = True Else isArrayEmpty = False

    End Function
    Private Sub arraySort(ByRef myArray)
    '*
    '* FUNCTION
    '* arraySort(myArray)
    '*
    '* DESCRIPTION
    '* Compares all items of given array, sorting them in ascending order.
    '* Calls self recursively until all items are sorted correctly.
    '*
    '* ARGUMENTS
    '* [ByRef] myArray()
    '* ----ARGUMENT TYPE---- [ByRef]
    '* ---DATA TYPE--- Array
    '* Array to be sorted, original array is directly affected by this subroutine
    '*
    '* RETURN VALUE
    '* None
    '*
    '*/

        If isArrayEmpty(myArray) Then Exit Sub 'myarray is empty or not assigned

        Dim ix, iy, endIndex, iStep As Long
        Dim tempValue

        endIndex = UBound(myArray)  'Get the end index of the array

        ' Gaps start at half the upper bound and halve each pass; an upper bound of 5 gives gaps 2
        ' then 1. An upper bound of 1 would give gap 0 and skip sorting, so it is forced to 1, and
        ' a single element (bound 0) is left as is.
        iStep = endIndex \ 2 'Divide by 2
        If endIndex = 1 Then iStep = 1 'If this is the end of the line, then we are dealing with normal addition again

        While iStep > 0 'Loop while iStep is greater than zero

            For ix = 0 To endIndex - iStep  'Loop from 0 to the upper boundary of the array minus iStep

                iy = ix 'Set index Y to be the current X

                'Check if Y is within the right bounds and if the value at Y is greater than the value at Y's step
                While iy >= 0 And myArray(iy) > myArray(iy + iStep)

                    ' The swap moves the smaller value toward the front; iy then steps back by
                    ' iStep, clamped at 0, so the value keeps sinking until it meets a smaller
                    ' one.
                    tempValue = myArray(iy)

                    myArray(iy) = myArray(iy + iStep)
                    myArray(iy + iStep) = tempValue

                    'Ternary operation to see if the Y position will remain within the array
                    If iy > iStep Then iy = iy - iStep Else iy = 0
                End While

            Next ix
            iStep = iStep \ 2

        End While


    End Sub

    Public ReadOnly Property keys(Optional ByVal unique As Boolean = False, Optional ByVal sorted As Boolean = False) As Object
        Get

            If unique = True Then
                Dim temp_array(-1) As Object
                Dim i As Integer

                ' Each key's first occurrence is kept, in stored order. Every key is compared with
                ' all keys kept so far, so the cost grows with the square of count. An empty list
                ' gives an empty array.
                For i = 0 To nKeys

                    Dim unique_bool = False
                    If Not isArrayEmpty(temp_array) Then
                        For j = LBound(temp_array) To UBound(temp_array)
                            If p_keys(i) = temp_array(j) Then
                                unique_bool = True
                                Exit For
                            End If
                        Next
                    End If


                    If unique_bool = False Then
                        If isArrayEmpty(temp_array) Then
                            ReDim temp_array(0)
                        Else
                            ReDim Preserve temp_array(UBound(temp_array) + 1)
                        End If

                        temp_array(UBound(temp_array)) = p_keys(i)
                    End If

                Next

                keys = temp_array

            Else
                ' ReDim Preserve builds a new array trimmed to count, so the spare capacity slots
                ' are dropped and sorting below does not reorder the stored keys.
                keys = p_keys
                ReDim Preserve keys(nKeys)
            End If

            ' Sorting applies only to the array being returned; stored entries keep their order.
            If sorted Then
                arraySort(keys)
            End If

        End Get
    End Property
    ''' <summary>
    ''' Indexes are zero-based and follow insertion order, or the order left by the last sort.
    ''' </summary>
    Public ReadOnly Property keyAtIndex(ByVal myIndex As Integer) As Object
        Get
            keyAtIndex = p_keys(myIndex)
         End Get
    End Property

    ''' <summary>
    ''' Trimmed to count like the non-unique keys result; entries without a second key show False.
    ''' </summary>
    Public ReadOnly Property keys2() As Object
        Get
            keys2 = p_keys2
            ReDim Preserve keys2(nKeys)
        End Get
    End Property
    Public ReadOnly Property key2AtIndex(ByVal myIndex As Integer) As Object
        Get
            key2AtIndex = p_keys2(myIndex)
        End Get
    End Property
    ''' <summary>
    ''' Collects the second key of every entry whose primary key matches, in stored order; with
    ''' entries (a,1), (b,2), (a,3), asking for a gives {1, 3}. With no match keys2k is never
    ''' dimensioned and Nothing is returned.
    ''' </summary>
    Public ReadOnly Property keys2ForKey(ByVal myKey) As Object
        Get


            Dim nKeys2k As Integer
            Dim keys2k As Object
            Dim first As Boolean = True

            For nKeys2k = 0 To nKeys
                If p_keys(nKeys2k) = myKey Then
                    If first Then
                        ReDim keys2k(0)
                        first = False
                    Else
                        ReDim Preserve keys2k(UBound(keys2k) + 1)
                    End If
                    keys2k(UBound(keys2k)) = p_keys2(nKeys2k)
                End If
            Next nKeys2k

            keys2ForKey = keys2k
        End Get
    End Property

    Public Function Add(ByVal myData, Optional ByVal myKey = Nothing, Optional ByVal myKey2 = Nothing)

        ' Without a key, the entry is keyed by its own position, count before adding: the first
        ' entry gets 0, the next 1. If that number is already used as a key, the duplicate check
        ' below applies to it.
        If myKey Is Nothing Then myKey = nKeys + 1

        ' The first Add stores into a one-slot set of arrays and skips every duplicate check,
        ' since nothing exists to collide with.
        If nKeys = -1 Then
            'initialize the key arrays
            nKeys = 0
            ReDim p_keys(0)
            ReDim p_keys2(0)
            ReDim p_data(0)
        Else

            'first, check to see if key exists
            Dim b1 = keyExists(myKey)
            ' b1 is kept because the key pair check further down needs it.
            If b1 Then
                If Not p_allowMultipleKeys Then
                    Add = False
                    Dim myKeyDesc As String = ""
                    ' The key is turned into text under Resume Next, so a key with no text form
                    ' just gives a message without the key suffix.
                    On Error Resume Next
                    myKeyDesc = myKey
                    On Error GoTo 0
                    If myKeyDesc <> "" Then myKeyDesc = " (key:" & myKeyDesc & ")"
                    Err.Raise(WMA_ErrorConstants.WMA_ErrKeyExists, "Add", WMA_ErrDescKeyExists & myKeyDesc)
                    Exit Function
                End If
            End If

            ' Errors from comparing key2 values are suppressed, so a failed lookup leaves b2
            ' unset and is treated as no match.
            On Error Resume Next
            Dim b2
            If Not myKey2 Is Nothing Then b2 = key2Exists(myKey2)
            On Error GoTo 0
            If Not myKey2 Is Nothing Then
                If b2 Then
                    If Not p_allowMultipleKeys2 Then
                        Add = False
                        Dim myKeyDesc As String = ""
                        On Error Resume Next
                        myKeyDesc = myKey
                        On Error GoTo 0
                        If myKeyDesc <> "" Then myKeyDesc = " (key:" & myKeyDesc & ")"
                        Err.Raise(WMA_ErrorConstants.WMA_ErrKeyExists, "Add", WMA_ErrDescKeyExists & myKeyDesc)
                        Exit Function
                    End If
                End If

                ' Runs only when the key and the second key each already appear, possibly in
                ' different entries; keyPairExists then requires both on one entry.
                If b1 And b2 Then
                    If keyPairExists(myKey, myKey2) Then
                        If Not allowMultipleKeyPairs Then
                            Add = False
                            Dim myKeyDesc As String = ""
                            On Error Resume Next
                            myKeyDesc = myKey & ", " & myKey2
                            On Error GoTo 0
                            If myKeyDesc <> "" Then myKeyDesc = " (keys:" & myKeyDesc & ")"
                            Err.Raise(WMA_ErrorConstants.WMA_ErrKeyPairExists, "Add", WMA_ErrDescKeyPairExists & myKeyDesc)
                            Exit Function
                        End If
                    End If
                End If
            Else
                ' Entries added without a second key store False, the same placeholder the first
                ' Add stores.
                myKey2 = False
            End If

            'add another data item to the array
            nKeys = nKeys + 1

            'dimension the dynamic keys/data if needed
            Dim newDim As Long
            ' With step 10, the second entry makes nKeys 1 and newDim 10, so the arrays grow to
            ' bound 10 (11 slots); entries up to nKeys 10 fit, and nKeys 11 gives newDim 20.
            newDim = Math.Ceiling(nKeys / dimStepSize) * dimStepSize
            ' Only grows here; the current upper bound is Length - 1.
            If newDim > p_keys.Length - 1 Then
                ReDim Preserve p_keys(newDim)
                ReDim Preserve p_keys2(newDim)
                ReDim Preserve p_data(newDim)
            End If
        End If

        ' The first Add writes slot 0, since nKeys was set to 0 above.
        p_keys(nKeys) = myKey

        If myKey2 Is Nothing Then
            p_keys2(nKeys) = False
        Else
            p_keys2(nKeys) = myKey2
        End If

        If IsArray(myData) Then myData = myData.Clone() ' each entry keeps its own array
        p_data(nKeys) = myData

        ' Returning the key lets callers learn the number assigned when they gave none.
        Add = myKey
    End Function

    ''' <summary>
    ''' Late-bound = comparison in stored order; the first match ends the scan.
    ''' </summary>
    Public Function keyExists(ByVal myKey) As Boolean
        Dim i As Integer
        keyExists = False
        For i = 0 To nKeys
            If p_keys(i) = myKey Then
                keyExists = True
                Exit For
            End If
        Next i
    End Function

    ''' <summary>
    ''' Same scan as keyExists over second keys; Add calls it under Resume Next.
    ''' </summary>
    Public Function key2Exists(ByVal myKey) As Boolean
        Dim i As Integer
        key2Exists = False
        For i = 0 To nKeys
            ' A key2 that cannot be compared with myKey, such as False beside a text, is no match.
            Try
                If p_keys2(i) = myKey Then
                    key2Exists = True
                    Exit For
                End If
            Catch ex As InvalidCastException
            End Try
        Next i
    End Function

    ''' <summary>
    ''' Both keys must match on the same index, not just exist somewhere.
    ''' </summary>
    Public Function keyPairExists(ByVal myKey, ByVal myKey2) As Boolean
        Dim i As Integer
        keyPairExists = False
        For i = 0 To nKeys
            If p_keys(i) = myKey And p_keys2(i) = myKey2 Then
                keyPairExists = True
                Exit For
            End If
        Next i
    End Function
    ''' <summary>
    ''' Shifts every later entry down one slot across all three arrays, so indexes past myIndex drop
    ''' by one; returns the removed data.
    ''' </summary>
    Public Function RemoveAtIndex(ByVal myIndex As Integer)

        RemoveAtIndex = Nothing

        Dim d_key, d_key2, d_data As Object
        d_key = p_keys(myIndex)
        d_key2 = p_keys2(myIndex)
        d_data = p_data(myIndex)

        Dim i As Integer
        For i = myIndex To nKeys - 1
            p_keys(i) = p_keys(i + 1)
            p_keys2(i) = p_keys2(i + 1)
            p_data(i) = p_data(i + 1)
        Next i

        nKeys = nKeys - 1

        'resize the array if necessary
        Dim newDim As Long
        ' With step 10 and bound 20, removing down to nKeys 10 gives newDim 10 and shrinks to
        ' bound 10. Removing the last entry makes nKeys -1, and Ceiling(-0.1) * 10 rounds to 0,
        ' leaving one slot; the next Add sees nKeys -1 and starts afresh.
        newDim = Math.Ceiling(nKeys / dimStepSize) * dimStepSize
        If newDim < p_keys.Length - 1 Then
            ReDim Preserve p_keys(newDim)
            ReDim Preserve p_keys2(newDim)
            ReDim Preserve p_data(newDim)
        End If

        RemoveAtIndex = d_data

    End Function

    ''' <summary>
    ''' The range check uses the backing array's capacity, not count. Returns the previous data, or
    ''' Nothing when the index is out of range and nothing is written.
    ''' </summary>
    Public Function SetByIndex(ByVal myData As Object, ByVal myIndex As Integer)

        SetByIndex = Nothing

        If myIndex >= LBound(p_data) And myIndex <= UBound(p_data) Then
            SetByIndex = p_data(myIndex)
            If IsArray(myData) Then myData = myData.Clone()
            p_data(myIndex) = myData
        End If

    End Function

    ''' <summary>
    ''' Replaces only the first entry with that key and returns its old data; a missing key returns
    ''' Nothing and adds nothing.
    ''' </summary>
    Public Function SetByKey(ByVal myData, ByVal myKey)

        SetByKey = Nothing

        Dim i As Integer
        For i = 0 To nKeys
            If p_keys(i) = myKey Then
                SetByKey = p_data(i)
                If IsArray(myData) Then myData = myData.Clone()
                p_data(i) = myData
                Exit For
            End If
        Next i

    End Function

    ''' <summary>
    ''' Removes only the first match; Nothing comes back both for a missing key and for a stored
    ''' Nothing.
    ''' </summary>
    Public Function RemoveByKey(ByVal myKey)
        RemoveByKey = Nothing

        Dim i As Integer
        For i = 0 To nKeys
            If p_keys(i) = myKey Then
                RemoveByKey = RemoveAtIndex(i)
                Exit For
            End If
        Next i
    End Function
    ''' <summary>
    ''' Like SetByKey, but both keys must match on one entry.
    ''' </summary>
    Public Function SetByKeyPair(ByVal myData, ByVal myKey, ByVal myKey2)

        SetByKeyPair = Nothing

        Dim i As Integer
        For i = 0 To nKeys
            If p_keys(i) = myKey And p_keys2(i) = myKey2 Then
                SetByKeyPair = p_data(i)
                If IsArray(myData) Then myData = myData.Clone()
                p_data(i) = myData
                Exit For
            End If
        Next i

    End Function

    ''' <summary>
    ''' Removes the first entry holding both keys, returning its data or Nothing.
    ''' </summary>
    Public Function RemoveByKeyPair(ByVal myKey, ByVal myKey2)
        RemoveByKeyPair = Nothing
        Dim i As Integer
        For i = 0 To nKeys
            If p_keys(i) = myKey And p_keys2(i) = myKey2 Then
                RemoveByKeyPair = RemoveAtIndex(i)
                Exit For
            End If
        Next i
    End Function

    Public ReadOnly Property itemByIndex(ByVal myIndex As Long) As Object
        Get
            ' Any error while reading the slot, such as an index outside the backing array, is
            ' raised again as WMA_ErrInvalidIndex.
            On Error GoTo err_handler
            itemByIndex = p_data(myIndex)
            Exit Property
err_handler:
            itemByIndex = False
            Err.Raise(WMA_ErrorConstants.WMA_ErrInvalidIndex,, WMA_ErrDescInvalidIndex)
         End Get
    End Property

    ''' <summary>
    ''' Position of the first entry with this key, or -1 when no entry has it.
    ''' </summary>
    Public ReadOnly Property keyIndex(ByVal myKey) As Integer
        Get
            Dim i As Integer
            keyIndex = -1
            For i = 0 To nKeys
                If p_keys(i) = myKey Then
                    keyIndex = i
                    Exit For
                End If
            Next i
        End Get
    End Property

    ''' <summary>
    ''' Data of the first entry with this key, or Nothing when none matches.
    ''' </summary>
    Public ReadOnly Property itemByKey(ByVal myKey) As Object
        'retrieve the data for the given key
        Get

        itemByKey = Nothing

        Dim i As Integer
        For i = 0 To nKeys
            If p_keys(i) = myKey Then
                itemByKey = p_data(i)
                Exit For
            End If
        Next i
        End Get
    End Property
    ''' <summary>
    ''' Both keys must match on the same entry; the first such entry wins.
    ''' </summary>
    Public ReadOnly Property itemByKeyPair(ByVal myKey, ByVal myKey2) As Object

        'retrieve the data for the given key pair
        Get

            itemByKeyPair = Nothing

            Dim i As Integer
            For i = 0 To nKeys
                If p_keys(i) = myKey And p_keys2(i) = myKey2 Then
                    itemByKeyPair = p_data(i)
                    Exit For
                End If
            Next i

        End Get
    End Property
    ''' <summary>
    ''' Entries without a second key hold False, so searching for False finds the first of them.
    ''' </summary>
    Public ReadOnly Property itemByKey2(ByVal myKey2) As Object

        'retrieve the data for the given key2
        Get

            itemByKey2 = Nothing

            Dim i As Integer
            For i = 0 To nKeys
                If p_keys2(i) = myKey2 Then
                    itemByKey2 = p_data(i)
                    Exit For
                End If
            Next i

        End Get
    End Property

    ''' <summary>
    ''' Reorders all three arrays by data with the same halving-gap exchange as arraySort. An empty
    ''' list exits with the default False. Any comparison error jumps to err_handler and returns
    ''' False, with entries possibly left part sorted.
    ''' </summary>
    Public Function sortByItem(Optional ascending As Boolean = True) As Boolean
        'sort the items given the respective key and key2

        If nKeys = -1 Then Exit Function

        On Error GoTo err_handler

        ' nKeys is the upper index, so n bounds the loops directly.
        Dim n As Long = nKeys 'number of elements in array

        Dim gap, i, j As Long
        gap = n \ 2 'integer divide
        ' Two entries give n 1 and gap 0, so the gap is forced to 1 to still compare them.
        If n = 1 Then gap = 1

        Do While gap > 0
            For i = 0 To n - gap
                j = i
                ' IIf evaluates both comparisons before choosing one, so every data pair must
                ' support both > and <.
                Do While j >= 0 And (IIf(ascending, p_data(j) > p_data(j + gap), p_data(j) < p_data(j + gap)))
                    Dim temp_key1 As Object = p_keys(j)
                    Dim temp_key2 As Object = p_keys2(j)
                    Dim temp_data As Object = p_data(j)
                    p_keys(j) = p_keys(j + gap)
                    p_keys2(j) = p_keys2(j + gap)
                    p_data(j) = p_data(j + gap)
                    p_keys(j + gap) = temp_key1
                    p_keys2(j + gap) = temp_key2
                    p_data(j + gap) = temp_data
                    If j > gap Then
                        j = j - gap
                    Else
                        j = 0
                    End If
                Loop
            Next i
            gap = gap \ 2
        Loop

        sortByItem = True
        On Error GoTo 0

        Exit Function

err_handler:
        sortByItem = False
    End Function

    ''' <summary>
    ''' Ascending by primary key alone.
    ''' </summary>
    Public Function sortByKey() As Boolean
        'sort the items given the respective key
        sortByKey = sort(1)
    End Function
    ''' <summary>
    ''' Ascending by second key alone.
    ''' </summary>
    Public Function sortByKey2() As Boolean
        'sort the items given the respective key2
        sortByKey2 = sort(2)
    End Function
    ''' <summary>
    ''' firstKey picks the main key (1 primary, 2 second) and secondKey breaks ties; sort(2, 1)
    ''' orders by second key, then by primary key within equal second keys. An empty list returns
    ''' the default False.
    ''' </summary>
    Public Function sort(Optional firstKey As Integer = 1, Optional secondKey As Integer = 0, Optional ascending As Boolean = True) As Boolean

        If nKeys = -1 Then Exit Function

        On Error GoTo err_handler

        Dim n As Long = nKeys 'number of elements in array

        Dim gap, i, j As Long
        gap = n \ 2 'integer divide
        If n = 1 Then gap = 1

        Do While gap > 0
            For i = 0 To n - gap
                j = i
                Do While j >= 0 And (isGreater(j, j + gap, firstKey, secondKey, ascending))
                    Dim temp_key1 As Object = p_keys(j)
                    Dim temp_key2 As Object = p_keys2(j)
                    Dim temp_data As Object = p_data(j)
                    p_keys(j) = p_keys(j + gap)
                    p_keys2(j) = p_keys2(j + gap)
                    p_data(j) = p_data(j + gap)
                    p_keys(j + gap) = temp_key1
                    p_keys2(j + gap) = temp_key2
                    p_data(j + gap) = temp_data
                    If j > gap Then
                        j = j - gap
                    Else
                        j = 0
                    End If
                Loop
            Next i
            gap = gap \ 2
        Loop

        ' Returning here keeps the success path from falling into err_handler.
        Return True

err_handler:
        Return False

    End Function

    ''' <summary>
    ''' True means the entry at i1 belongs after the one at i2 in the requested direction, so the
    ''' caller swaps them. A secondKey of 0, equal to firstKey or above 2 leaves only firstKey in
    ''' use; a firstKey other than 1 or 2 yields False and nothing moves.
    ''' </summary>
    Private Function isGreater(ByVal i1 As Long, ByVal i2 As Long, ByVal firstKey As Integer, ByVal secondKey As Integer, ByVal ascending As Boolean) As Boolean

        isGreater = False
        If secondKey <= 0 Or secondKey = firstKey Or secondKey > 2 Then

            If firstKey = 1 Then
                If ascending Then
                    isGreater = p_keys(i1) > p_keys(i2)
                Else
                    isGreater = p_keys(i1) < p_keys(i2)
                End If
            ElseIf firstKey = 2 Then
                If ascending Then
                    isGreater = p_keys2(i1) > p_keys2(i2)
                Else
                    isGreater = p_keys2(i1) < p_keys2(i2)
                End If
            End If

        Else

            If firstKey = 1 And secondKey = 2 Then

                If ascending Then
                    ' For primary keys a and a with second keys 3 and 1, the primary keys tie, 3 >
                    ' 1 is True and the entries are swapped. IIf evaluates both comparisons, so
                    ' both key kinds must be comparable.
                    isGreater = IIf(p_keys(i1) = p_keys(i2), p_keys2(i1) > p_keys2(i2), p_keys(i1) > p_keys(i2))
                Else
                    isGreater = IIf(p_keys(i1) = p_keys(i2), p_keys2(i1) < p_keys2(i2), p_keys(i1) < p_keys(i2))
                End If

            ElseIf firstKey = 2 And secondKey = 1 Then

                If ascending Then
                    isGreater = IIf(p_keys2(i1) = p_keys2(i2), p_keys(i1) > p_keys(i2), p_keys2(i1) > p_keys2(i2))
                Else
                    isGreater = IIf(p_keys2(i1) = p_keys2(i2), p_keys(i1) < p_keys(i2), p_keys2(i1) < p_keys2(i2))
                End If

            End If

        End If

    End Function
    ''' <summary>
    ''' Returns the backing data array, spare capacity slots past count included; call finalizeSize
    ''' first to get exactly count items.
    ''' </summary>
    Public ReadOnly Property items() As Object
        Get
            items = p_data
        End Get
    End Property
    ''' <summary>
    ''' Sets the growth step before any Add divides by it.
    ''' </summary>
    Public Sub New()
        dimStepSize = WMA_DefaultDimStepSize
    End Sub

    ''' <summary>
    ''' Trims capacity to count; a later Add finds no spare slot and grows again to the next
    ''' multiple of dimStepSize.
    ''' </summary>
    Public Sub finalizeSize()
        'makes each component of the array only big enough to fill it
        ReDim Preserve p_keys(nKeys)
        ReDim Preserve p_keys2(nKeys)
        ReDim Preserve p_data(nKeys)
    End Sub
End Class
