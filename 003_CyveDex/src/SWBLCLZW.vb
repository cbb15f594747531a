''' <summary>
''' LZW compression of strings, with the dictionary held in the string array arr, where a code is an
''' array index. Compress and Decompress each rebuild the dictionary from every single character,
''' then append one entry per step, so both sides grow identical dictionaries. Compress returns the
''' codes comma-separated and also fills a caller's integer array; DecompressArray joins such codes
''' back into that text for Decompress. CharacterBytesCount must hold the same value for
''' decompressing as for compressing.
''' </summary>
Public Class SWBLCLZW
    ''' <summary>
    ''' While True, the next Add writes into the last existing slot instead of growing the array.
    ''' </summary>
    Private flgFirstTime As Boolean = True
    Dim arr(32) As String
    ''' <summary>
    ''' The default of 2 gives an alphabet of 2^16 = 65536 single characters.
    ''' </summary>
    Private m_CharacterBytesCount As Integer = 2
    Public Function CharacterBytesCount() As Integer
        CharacterBytesCount = m_CharacterBytesCount
    End Function
    Public Sub CharacterBytesCount(ByVal vNewValue As Integer)
        m_CharacterBytesCount = vNewValue
    End Sub

    Private Function Add(ByVal Entry As String) As Integer
        If flgFirstTime = True Then flgFirstTime = False Else ReDim Preserve arr(UBound(arr) + 1)
        arr(UBound(arr)) = Entry
        Add = UBound(arr)
    End Function
    ''' <summary>
    ''' Linear scan, so each lookup costs time proportional to the dictionary size.
    ''' </summary>
    Private Function IsExists(ByVal Entry As String) As Boolean
        Dim i As Integer, Value As Boolean
        Value = False
        For i = LBound(arr) To UBound(arr)
            If arr(i) = Entry Then Value = True : Exit For
        Next i
        IsExists = Value
    End Function
    Private Function IsIndexExists(ByVal Index As Integer) As Boolean
        Dim Value As Boolean = False
        If (Index <= UBound(arr)) = True Then
            Value = True
        Else
            Value = False
        End If
        IsIndexExists = Value
    End Function
    Private Function GetValue(ByVal Index As Integer) As String
        If IsIndexExists(Index) Then
            GetValue = arr(Index)
        Else
            GetValue = ""
        End If
    End Function
    Private Function GetIndexOf(ByVal Entry As String) As Integer
        Dim i As Integer, Value As Integer
        Value = -1
        For i = LBound(arr) To UBound(arr)
            If arr(i) = Entry Then Value = i : Exit For
        Next i
        GetIndexOf = Value
    End Function
    Private Function SafeLeft(ByVal InputString As String, ByVal length As Integer) As String
        If Len(InputString) >= length Then
            SafeLeft = Left(InputString, length)
        Else
            SafeLeft = InputString
        End If
    End Function
    Private Sub InitializeDictionary()
        Dim i As Integer
        ' Each Compress or Decompress starts from a fresh dictionary.
        ReDim arr(32)
        flgFirstTime = True
        ' Because arr starts with bound 32 and the first Add fills slot 32, ChrW(i) gets code i +
        ' 32; with 2 bytes the seed entries take codes 32 to 65567.
        For i = 0 To 2 ^ (m_CharacterBytesCount * 8) - 1
            Me.Add(ChrW(i))
        Next i
    End Sub

    Private Function length() As Integer
        length = UBound(arr)
    End Function

    ' Compress public method
    Public Function Compress(ByVal UncompressedData As String, ByRef codeCount As Integer, ByRef arr() As Integer) As String
        Dim DictionaryIndex As Integer
        Dim MergedEntry As String
        Dim CurrentLetter As String
        Dim Current As String

        Dim CompressedData As String
        CompressedData = ""

        InitializeDictionary()
        codeCount = 0
        ' The code array grows by 1024 once codeCount passes the bound, so the write after the
        ' loop always fits.
        ReDim arr(1024)
        Dim codesBound As Integer = 1024
        Dim i As Integer = 0
        Current = ""
        For i = 1 To Len(UncompressedData)
            CurrentLetter = Mid(UncompressedData, i, 1)
            MergedEntry = Current & CurrentLetter
            If IsExists(MergedEntry) Then
                Current = MergedEntry
            Else
                DictionaryIndex = Add(MergedEntry)

                DictionaryIndex = GetIndexOf(Current)
                CompressedData = CompressedData & IIf(CompressedData = "", "", ",") & DictionaryIndex

                arr(codeCount) = DictionaryIndex
                codeCount = codeCount + 1
                If codeCount > codesBound Then
                    codesBound = codesBound + 1024
                    ReDim Preserve arr(codesBound)
                End If

                Current = CurrentLetter
            End If
        Next i

        ' Emits the pending prefix; for empty input Current is empty and matches the unset slot 0,
        ' giving the single code 0.
        CompressedData = CompressedData & IIf(CompressedData = "", "", ",") & GetIndexOf(Current)
        arr(codeCount) = GetIndexOf(Current)
        codeCount = codeCount + 1
        Compress = CompressedData
    End Function
    ''' <summary>
    ''' Rebuilds the comma-separated form from the first codeCount codes, then decodes it.
    ''' </summary>
    Public Function DecompressArray(ByVal codeCount As Integer, ByVal arr() As Long) As String
        Dim CompressedData As String
        CompressedData = ""
        ' Takes Long codes, so the Integer array filled by Compress must be converted before it is
        ' passed here.
        For i As Integer = 0 To codeCount - 1
            CompressedData = CompressedData & IIf(CompressedData = "", "", ",") & arr(i)
        Next
        DecompressArray = Decompress(CompressedData)
    End Function
    Public Function Decompress(ByVal compresseddata As String) As String
        Dim UncompressedData As String
        UncompressedData = ""
        If compresseddata = "" Then Return ""
        Dim CompressedArray() As String

        InitializeDictionary()
        Dim CurrentCharacter As String, Temp As String, k As Integer
        UncompressedData = ""
        Temp = ""
        CompressedArray = Split(compresseddata, ",")
        CurrentCharacter = CompressedArray(0)
        UncompressedData = UncompressedData & GetValue(CurrentCharacter)
        Dim Previous As String = CurrentCharacter

        For k = 1 To UBound(CompressedArray)
            CurrentCharacter = CompressedArray(k)

            If IsIndexExists(CurrentCharacter) Then
                Temp = GetValue(CurrentCharacter)
            Else
                ' A code one past the newest entry means the entry about to be made: the previous
                ' string plus its own first character. Thus "97,65568" gives A, then AA, so AAA.
                If Not IsIndexExists(CurrentCharacter) And CurrentCharacter = length() + 1 Then
                    Temp = GetValue(Previous) & SafeLeft(GetValue(Previous), 1)
                Else
                    MsgBox("Bad compressed.")
                End If
            End If
            UncompressedData = UncompressedData & Temp
            ' Adds the entry the compressor made at this point: the previous string plus the
            ' current string's first character.
            Add(GetValue(Previous) & SafeLeft(Temp, 1))
            Previous = GetIndexOf(Temp)
        Next k

        Decompress = UncompressedData
    End Function
End Class
