' Holds references to datasets as pairs of group name and dataset name, and stores a list of them
' as plain text lines. DataSetIDs.Write writes a header line and the count, and then each
' DataSetID writes its own header, group name and dataset name. Read consumes the same lines in
' the same order, so the two must change together.
Imports System.IO


Public Class DataSetID

    Private mGroupeName As String = String.Empty
    Private mDataSetName As String = String.Empty

    Public Sub New()

    End Sub

    Public Sub New(ByVal GroupeName As String, ByVal DataSetName As String)
        mGroupeName = GroupeName
        mDataSetName = DataSetName
    End Sub

#Region "Properties"

    ''' <summary>
    ''' Gets or sets the Groupe's name of the DataSetID.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property GroupeName() As String
        Get
            Return mGroupeName
        End Get
        Set(ByVal value As String)
            mGroupeName = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the Dataset's name of the DataSetID.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property DataSetName() As String
        Get
            Return mDataSetName
        End Get
        Set(ByVal value As String)
            mDataSetName = value
        End Set
    End Property

#End Region

#Region "Private Members"

    Friend Sub Write(ByVal SW As StreamWriter)

        ' Three lines per ID. Read skips the header text and never checks it.
        SW.WriteLine("BraviNo.DataSetID")
        SW.WriteLine(mGroupeName)
        SW.WriteLine(mDataSetName)

    End Sub

    Friend Sub Read(ByVal SR As StreamReader)
        SR.ReadLine()
        mGroupeName = SR.ReadLine
        mDataSetName = SR.ReadLine

    End Sub

#End Region

End Class

Public Class DataSetIDs
    Implements System.Collections.Generic.IEnumerable(Of DataSetID)


#Region "Members"

    Private mList As New List(Of DataSetID)

#End Region

#Region "Add/Remove/Clear members"

    Public Sub Add(ByVal DSID As DataSetID)
        mList.Add(DSID)
    End Sub

    Public Sub Clear()
        mList.Clear()
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return mList.Count
        End Get
    End Property

#End Region

    Public Sub Write(ByVal SW As StreamWriter)
        ' A list of two IDs takes 2 + 2 × 3 = 8 lines.
        SW.WriteLine("BraviNo.DataSetIDs")
        SW.WriteLine(mList.Count)
        For Each DS As DataSetID In mList
            DS.Write(SW)
        Next
    End Sub

    Public Sub Read(ByVal SR As StreamReader)
        ' Replaces the current contents. The count line is converted to Integer implicitly, so a
        ' non-numeric line throws, and a zero count yields an empty list.
        mList.Clear()
        Dim header As String = SR.ReadLine
        Dim tempCount As Integer = SR.ReadLine

        For i As Integer = 0 To tempCount - 1
            Dim DSID As DataSetID = New DataSetID
            Call DSID.Read(SR)
            mList.Add(DSID)
        Next
    End Sub

#Region "Enumerator"

    Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of DataSetID) Implements System.Collections.Generic.IEnumerable(Of DataSetID).GetEnumerator
        Return mList.GetEnumerator()
    End Function

    Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return mList.GetEnumerator()
    End Function

#End Region

End Class
