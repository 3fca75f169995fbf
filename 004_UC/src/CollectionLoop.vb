' Keeps two VB Collections: one holds the ClassLoopBuff entries, each optionally keyed by sKey;
' the other holds the ClassLoopData shared by all entries with the same Key. Add creates an entry
' and either reuses the shared data for its Key or creates it, counting references. Remove drops
' an entry and deletes the shared data only when the last entry using it goes. Every member runs
' under On Error Resume Next, so errors are skipped instead of raised.
Option Explicit On

Public Class CollectionLoop
    Private mCol As New Collection
    Private mColData As New Collection

    Public Function Add(ByVal Key As String, ByVal CtlAddr As Byte, ByVal ModBusFunction As Byte, ByVal TPLCmd As Short, _
        ByVal Length As Short, ByVal maxRetry As Integer, ByVal minSecondError As Integer, ByVal paramValue() As Short, _
        ByVal ReadMemoryOnly As Boolean, ByVal InComError As Boolean, Optional ByVal sKey As String = "") As ClassLoopBuff
        ' Any failing statement is skipped and execution goes on. A duplicate sKey is refused first:
        ' nothing is stored or counted, and Nothing is returned.
        On Error Resume Next
        If Len(sKey) > 0 AndAlso mCol.Contains(sKey) Then Exit Function
        Dim myLoopBuff As New ClassLoopBuff
        Dim myLoopData As ClassLoopData
        Dim i As Integer
        Dim newData() As Short
        myLoopBuff.Key = Key
        myLoopBuff.CtlAddr = CtlAddr
        myLoopBuff.ModBusFunction = ModBusFunction
        myLoopBuff.TPLCmd = TPLCmd
        myLoopBuff.Length = Length
        ' An entry added while communication is in error starts flagged to retry with NbrRetry at
        ' 100; otherwise it starts with no retries.
        If InComError Then
            myLoopBuff.ToRetry = True
            myLoopBuff.NbrRetry = 100
        Else
            myLoopBuff.ToRetry = False
            myLoopBuff.NbrRetry = 0
        End If
        myLoopBuff.ToDelete = False
        myLoopBuff.ReadMemoryOnly = ReadMemoryOnly
        ' paramValue is copied so the caller's array can change later without affecting the entry.
        ReDim newData(UBound(paramValue))
        For i = LBound(newData) To UBound(newData)
            newData(i) = paramValue(i)
        Next i
        myLoopBuff.paramData = newData
        If mColData.Contains(Key) Then
            myLoopData = CType(mColData.Item(Key), ClassLoopData)
        Else
            myLoopData = New ClassLoopData
            ' New shared data holds Length words, so Length 4 gives indices 0 to 3, with word 0
            ' set to 10; with Length 0 the array is empty, and the write to word 0 fails and is
            ' skipped.
            ReDim newData(Length - 1)
            newData(0) = 10S
            myLoopData.data = newData
            myLoopData.RefCount = 0
            myLoopData.ToRetry = False 'pas en erreur
            myLoopData.maxRetry = maxRetry '23 june 2011
            myLoopData.minSecondError = minSecondError
            mColData.Add(myLoopData, Key)
            ' Runs after the data is added to mColData, so StartInError acts on the object already
            ' stored under Key.
            If InComError Then
                myLoopData.ToRetry = True
                myLoopData.StartInError()
            End If
        End If
        myLoopData.RefCount += 1 'we increment ref counter of loopData as data can be updates from different reading adresses
        ' Without sKey the entry is reachable only by its 1-based position in mCol; with it, by
        ' sKey as well.
        If Len(sKey) = 0 Then
            mCol.Add(myLoopBuff)
        Else
            mCol.Add(myLoopBuff, sKey)
        End If
        Dim s As String = "ClotionLoop.ADD::Adding message " & vbCrLf
        OutputDebugString(s)
        Add = myLoopBuff
        myLoopBuff = Nothing
    End Function
    Public Property loopData(ByVal Key As String) As ClassLoopData
        Get
            On Error Resume Next
            loopData = CType(mColData.Item(Key), ClassLoopData)
        End Get
        Set(ByVal value As ClassLoopData)

        End Set
    End Property
    Default Public Property data(ByVal Key As String) As Short()
        Get
            On Error Resume Next
            ' Returns the shared array itself; for an unknown Key the error is skipped and Nothing
            ' is returned.
            data = mColData.Item(Key).data
        End Get
        Set(ByVal Value As Short())
            On Error Resume Next
            Dim myLoopData As ClassLoopData
            Dim i As Long
            Dim newData() As Short
            ' Replaces the shared data with a copy of Value, so every entry with this Key sees the
            ' new words.
            myLoopData = CType(mColData.Item(Key), ClassLoopData)
            ReDim newData(UBound(Value))
            For i = LBound(newData) To UBound(newData)
                newData(CInt(i)) = Value(CInt(i))
            Next i
            myLoopData.data = newData
        End Set
    End Property
    Public ReadOnly Property Item(ByVal vntIndexKey As Object) As ClassLoopBuff
        Get
            On Error Resume Next
            Item = CType(mCol.Item(vntIndexKey), ClassLoopBuff)
        End Get
    End Property
    Public ReadOnly Property Count() As Long
        Get
            On Error Resume Next
            Count = mCol.Count()
        End Get
    End Property
    Public Sub Remove(ByVal vntIndexKey As Object)
        On Error Resume Next
        Dim myLoopDat As ClassLoopData
        Dim Key As Object
        ' For example, two Adds with Key "A" give RefCount 2. The first Remove drops it to 1 and
        ' keeps the data; the second drops it to 0 and removes it from mColData.
        Key = mCol.Item(vntIndexKey).Key
        myLoopDat = CType(mColData.Item(Key), ClassLoopData)
        myLoopDat.RefCount -= 1
        If myLoopDat.RefCount = 0 Then
            mColData.Remove(Key)
        End If
        Dim s As String = "removing message" & vbCrLf
        OutputDebugString(s)
        mCol.Remove(vntIndexKey)
    End Sub


    Public Sub New()
        On Error Resume Next
    End Sub


End Class
