' Stand-in for the maker's library NorthernApex (utilities): a bounded blocking queue, byte
' writer and reader, and hex text of arrays.
Imports System.Threading

Namespace Global.NorthernApex.Utility
    ''' <summary>
    ''' First in, first out, holding at most Capacity items. EventDataAvailable is set while items wait.
    ''' </summary>
    Public Class BlockingQueue(Of T)
        Private ReadOnly mItems As New Queue(Of T)
        Private ReadOnly mCapacity As Integer
        Private ReadOnly mDataAvailable As New ManualResetEvent(False)

        Public Sub New(Capacity As Integer)
            mCapacity = Capacity
        End Sub

        Public ReadOnly Property EventDataAvailable As WaitHandle
            Get
                Return mDataAvailable
            End Get
        End Property

        Public ReadOnly Property IsEmpty As Boolean
            Get
                SyncLock mItems
                    Return (mItems.Count = 0)
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' Waits as long as it takes for room.
        ''' </summary>
        Public Sub Enqueue(Item As T)
            Enqueue(Item, Timeout.Infinite)
        End Sub

        ''' <summary>
        ''' Returns False, without adding the item, when the queue is still full after Timeout_ms.
        ''' </summary>
        Public Function Enqueue(Item As T, Timeout_ms As Integer) As Boolean
            SyncLock mItems
                While (mItems.Count >= mCapacity)
                    If (Not Monitor.Wait(mItems, Timeout_ms)) Then
                        Return False
                    End If
                End While
                mItems.Enqueue(Item)
                mDataAvailable.Set()
                Monitor.PulseAll(mItems)
            End SyncLock
            Return True
        End Function

        ''' <summary>
        ''' Waits for an item when the queue is empty.
        ''' </summary>
        Public Function Dequeue() As T
            SyncLock mItems
                While (mItems.Count = 0)
                    Monitor.Wait(mItems)
                End While
                Dim Item As T = mItems.Dequeue()
                If (mItems.Count = 0) Then
                    mDataAvailable.Reset()
                End If
                Monitor.PulseAll(mItems)
                Return Item
            End SyncLock
        End Function
    End Class

    ''' <summary>
    ''' Collects bytes. UInt16 words are written most significant byte first, the order in which
    ''' a tag's memory words (the TID) are read out: &HE280 gives E2 80.
    ''' </summary>
    Public Class ByteWriter
        Private ReadOnly mBytes As New List(Of Byte)

        Public Sub AddRange(Words As IEnumerable(Of UInt16))
            For Each Word As UInt16 In Words
                mBytes.Add(CByte(Word >> 8))
                mBytes.Add(CByte(Word And &HFF))
            Next
        End Sub

        Public Function ToByteArray() As Byte()
            Return mBytes.ToArray()
        End Function
    End Class

    ''' <summary>
    ''' Reads values from a byte array, moving forward past each one.
    ''' </summary>
    Public Class ByteReader
        Private ReadOnly mData As Byte()
        Private mPos As Integer

        Public Sub New(Data As Byte())
            mData = Data
        End Sub

        ''' <summary>
        ''' Least significant byte first: 2C 01 00 00 gives 300.
        ''' </summary>
        Public Function ReadUInt32() As UInt32
            Dim Value As UInt32 = CUInt(mData(mPos)) Or (CUInt(mData(mPos + 1)) << 8) Or (CUInt(mData(mPos + 2)) << 16) Or (CUInt(mData(mPos + 3)) << 24)
            mPos += 4
            Return Value
        End Function
    End Class

    Public NotInheritable Class ArrayEx
        ''' <summary>
        ''' Prefix, then each element as upper-case hex of its full width (2 digits a byte, 4 a
        ''' UInt16), joined by Separator: ({&H0, &H16}, "", ":") gives "00:16";
        ''' ({&HE280US, &H1160US}, "0x", "") gives "0xE2801160".
        ''' </summary>
        Public Shared Function AsString(Arr As Array, Optional Prefix As String = "", Optional Separator As String = " ") As String
            Dim Digits As Integer = Runtime.InteropServices.Marshal.SizeOf(Arr.GetType().GetElementType()) * 2
            Dim Parts As New List(Of String)
            For Each Item As Object In Arr
                Parts.Add(String.Format("{0:X" & Digits & "}", Item))
            Next
            Return Prefix & String.Join(Separator, Parts)
        End Function
    End Class
End Namespace
