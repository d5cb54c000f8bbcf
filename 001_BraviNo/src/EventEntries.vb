''' <summary>
''' Keeps EventEntry objects in a private list and exposes them to For Each, newest first.
''' </summary>
Public Class EventEntries
    Implements IEnumerable(Of EventEntry)

#Region "Members"

    Private mList As List(Of EventEntry) = New List(Of EventEntry)

#End Region

#Region "Methods"

    Public Sub Add(ByVal Entry As EventEntry)
        ' Inserting at index 0 keeps the newest entry first but shifts every existing entry on
        ' each Add.
        mList.Insert(0, Entry)
    End Sub

    Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of EventEntry) Implements System.Collections.Generic.IEnumerable(Of EventEntry).GetEnumerator
        Return mList.GetEnumerator
    End Function

    ''' <summary>
    ''' Returns the same list enumerator for non-generic callers.
    ''' </summary>
    Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return mList.GetEnumerator
    End Function

#End Region

End Class
