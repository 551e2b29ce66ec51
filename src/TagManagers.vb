Imports Visibility_Portal.LLRPControl
Imports NorthernApex

''' <summary>
''' Keeps one record per tag EPC, sorted by EPC. A repeat read refreshes the stored record
''' instead of replacing it.
''' </summary>
Public Class TagManager
    Inherits SortedDictionary(Of String, TagRecord)

    ''' <summary>
    ''' Adds/inserts a new TagRecord. Intended to be used to update the list of current RFID read activity
    ''' </summary>
    ''' <param name="TagRec"></param>
    ''' <remarks></remarks>
    Public Sub UpsertTagRecord(ByVal TagRec As TagRecord)
        Try
            Dim tKey As String = TagRec.RFIDTag.EPCTag.EPC

            ' An existing record keeps its FirstSeen, status and NewTag. Only LastSeen is
            ' taken from the incoming read, which keeps it from expiring, and the incoming
            ' record is dropped.
            If (Me.ContainsKey(tKey)) Then
                Me.Item(tKey).LastSeen = TagRec.LastSeen
            Else
                Me.Add(tKey, TagRec)
            End If
        Catch ex As Exception
            ' Errors, such as a Nothing TagRec, are logged and swallowed, so the caller gets
            ' no failure signal.
            Logger.Log(Logger.LogLevel.ERR, "Error adding RFID tag to list {0}", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Whether a record holds the tag with these serialized TID bytes.
    ''' </summary>
    Public Function HasTagWithTID(ByVal TIDBytes As Byte()) As Boolean
        Return (Me.GetTagRecordByTID(TIDBytes) IsNot Nothing)
    End Function

    ''' <summary>
    ''' The first record, in EPC order, whose tag has these serialized TID bytes; Nothing if none.
    ''' The records stay keyed by EPC, so this is a search.
    ''' </summary>
    Public Function GetTagRecordByTID(ByVal TIDBytes As Byte()) As TagRecord
        For Each TagRec As TagRecord In Me.Values
            If (TagRec.RFIDTag.SerializedTIDAsBytes().SequenceEqual(TIDBytes)) Then
                Return TagRec
            End If
        Next
        Return Nothing
    End Function

End Class

''' <summary>
''' Applies the same upsert rules as TagManager.
''' </summary>
Public Class InventoryTagManager
    Inherits SortedDictionary(Of String, TagRecord)

    ''' <summary>
    ''' Adds/inserts a new TagRecord. Intended to be used to update the list of current RFID read activity
    ''' </summary>
    ''' <param name="TagRec"></param>
    ''' <remarks></remarks>
    Public Sub UpsertTagRecord(ByVal TagRec As TagRecord)
        Try
            Dim tKey As String = TagRec.RFIDTag.EPCTag.EPC

            If (Me.ContainsKey(tKey)) Then
                Me.Item(tKey).LastSeen = TagRec.LastSeen
            Else
                Me.Add(tKey, TagRec)
            End If
        Catch ex As Exception
            Logger.Log(Logger.LogLevel.ERR, "Error adding RFID tag to list {0}", ex.Message)
        End Try
    End Sub

End Class
