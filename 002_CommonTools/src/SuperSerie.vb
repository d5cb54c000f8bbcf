' Holds one plotted time series, with Date values on X and Single values on Y, plus its display
' settings: axis sides, color, dash style, line size, units and visibility. The constructor stores
' the given arrays by reference, so the caller and the series share them. singleAxis is a separate
' helper that copies only the points inside a date window into fresh arrays and leaves the source
' series untouched.
Imports System
Imports System.Drawing.Drawing2D
Imports System.Drawing
Imports NPlot

Public Class SuperSerie
    ''' <summary>
    ''' Must stay declared above _Color, because field initializers run in declaration order and
    ''' _Color's initializer calls RandomRGBColor, which reads this generator.
    ''' </summary>
    Private m_Rnd As New Random


    Dim _Name As String
    Dim _X() As Date
    Dim _Y() As Single
    Dim _Units As String
    Dim _IsLeftOrRight As LeftOrRight = LeftOrRight.LeftAxis
    Dim _IsTopOrBottom As TopOrBottom = TopOrBottom.BottomAxis
    Dim _Visible As Boolean = True
    Dim _Color As Color = RandomRGBColor()
    Dim _DashStyle As Drawing2D.DashStyle
    Dim _Size As Single


    Public Sub New(ByRef NewName As String, ByRef NewLeftOrRight As LeftOrRight, ByRef NewTopOrBottom As TopOrBottom, ByRef NewColor As Color, ByRef NewDashStyle As DashStyle, ByRef NewSize As Single, ByRef xVector As Date(), ByRef yVector As Single(), ByRef index As Integer, ByRef Factor As Single, ByRef NewUnits As String)
        'Initialize the series name
        _Name = NewName
        'Initialize the series axe
        _IsLeftOrRight = NewLeftOrRight
        _IsTopOrBottom = NewTopOrBottom
        'Initialize the series style, units and X-Y
        _Color = NewColor
        _DashStyle = NewDashStyle
        _Size = NewSize
        _Units = NewUnits
        _X = xVector
        _Y = yVector
    End Sub

    ''' <summary>
    ''' Each channel comes from Next(100, 255), so it lies between 100 and 254, and alpha is always
    ''' 255. For example, 100, 180 and 254 give an opaque light color, never a dark one.
    ''' </summary>
    Public Function RandomRGBColor() As Color
        Dim red As Integer = Me.m_Rnd.Next(100, 255)
        Dim green As Integer = Me.m_Rnd.Next(100, 255)
        Dim blue As Integer = Me.m_Rnd.Next(100, 255)

        Return Color.FromArgb(255, red, green, blue)
    End Function


    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property

    Public Property X() As Date()
        Get
            ' Returns the stored array itself, so writing into it changes this series' data.
            Return _X
        End Get
        Set(ByVal value As Date())
            _X = value
        End Set
    End Property

    Public Property Y() As Single()
        Get
            Return _Y
        End Get
        Set(ByVal value As Single())
            _Y = value
        End Set
    End Property

    Public Property Units() As String
        Get
            Return _Units
        End Get
        Set(ByVal value As String)
            _Units = value
        End Set
    End Property


    Public Property IsLeftOrRight() As LeftOrRight
        Get
            Return _IsLeftOrRight
        End Get
        Set(ByVal value As LeftOrRight)
            _IsLeftOrRight = value
        End Set
    End Property

    Public Property IsTopOrBottom() As TopOrBottom
        Get
            Return _IsTopOrBottom
        End Get
        Set(ByVal value As TopOrBottom)
            _IsTopOrBottom = value
        End Set
    End Property

    Public Property Visible() As Boolean
        Get
            Return _Visible
        End Get
        Set(ByVal value As Boolean)
            _Visible = value
        End Set
    End Property

    Public Property Color() As Color
        Get
            Return _Color
        End Get
        Set(ByVal value As Color)
            _Color = value
        End Set
    End Property

    Public Property Size() As Single
        Get
            Return _Size
        End Get
        Set(ByVal value As Single)
            _Size = value
        End Set
    End Property

    Public Property DashStyle() As DashStyle
        Get
            Return _DashStyle
        End Get
        Set(ByVal value As DashStyle)
            _DashStyle = value
        End Set
    End Property


End Class

''' <summary>
''' Builds a trimmed copy of a series that holds only the points whose date lies between MinDate and
''' MaxDate, both included.
''' </summary>
Class singleAxis
    Public Name As String
    Public X() As Date
    Public Y() As Single
    Public Sub New(ByRef _Name As String, ByRef _X() As Date, ByRef _Y() As Single, ByRef MinDate As Date, ByRef MaxDate As Date)
        Me.Name = _Name
        ' --- Determine which part of the input series is in the displayed X-limits, and put
        '     that part of data in an intermediate list "listX|listY"
        Dim listX As New List(Of Date)
        Dim listY As New List(Of Single)
        For i = 0 To _X.Length - 1
            ' Stops at the first date past MaxDate, so _X must be in ascending order, and _Y needs
            ' at least as many entries as the points read. For days 1 to 4, with MinDate day 2 and
            ' MaxDate day 3, days 2 and 3 are kept and the loop ends at day 4.
            If _X(i) > MaxDate Then Exit For
            ' Both ends of the shown range are kept.
            If _X(i) >= MinDate Then
                listX.Add(_X(i))
                listY.Add(_Y(i))
            End If
        Next
        ' --- Transfer these intermediate Lists to the singleAxis's arrays "X| Y"
        Dim arX(listX.Count - 1) As Date
        Dim arY(listY.Count - 1) As Single
        For i = 0 To listX.Count - 1
            arX(i) = listX(i)
            arY(i) = listY(i)
        Next
        ' --- Return the arrays to X|Y
        Me.X = arX
        Me.Y = arY
    End Sub
End Class
