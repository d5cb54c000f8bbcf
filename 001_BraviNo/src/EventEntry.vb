''' <summary>
''' Read-only outside this assembly, because the constructor and all setters are Friend.
''' </summary>
Public Class EventEntry
    Private mText As String
    Private mDescription As String
    Private mDate As Date

    ''' <summary>
    ''' Stores the three values exactly as given, with no checks, so Text and Description may be
    ''' Nothing or empty.
    ''' </summary>
    Friend Sub New(ByVal [Date] As Date, ByVal Text As String, ByVal Description As String)
        Me.mDate = [Date]
        Me.mText = Text
        Me.mDescription = Description
    End Sub

    Public Property Text As String
        Get
            Return Me.mText
        End Get
        Friend Set(ByVal value As String)
            Me.mText = value
        End Set
    End Property

    Public Property Description As String
        Get
            Return Me.mDescription
        End Get
        Friend Set(ByVal value As String)
            Me.mDescription = value
        End Set
    End Property

    ''' <summary>
    ''' The brackets let the keyword Date be used as the property name; the value keeps any time of
    ''' day it was given.
    ''' </summary>
    Public Property [Date] As Date
        Get
            Return Me.mDate
        End Get
        Friend Set(ByVal value As Date)
            Me.mDate = value
        End Set
    End Property
End Class
