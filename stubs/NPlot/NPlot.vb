' Stand-in for the NPlot chart library (not served by any registry here).
' It holds only the types and members that CommonTools' SuperChart and SuperSerie call:
' the surface keeps the drawables and axes it is given, each axis takes its world range from
' the data (dates as ticks), and line and step plots are painted as lines scaled to their axes.
Namespace NPlot

    Public Structure RectangleD
        Public X, Y, Width, Height As Double
        Public Sub New(x As Double, y As Double, width As Double, height As Double)
            Me.X = x : Me.Y = y : Me.Width = width : Me.Height = height
        End Sub
    End Structure

    Public Class Axis
        Public Property WorldMin As Double
        Public Property WorldMax As Double
        Public Property Label As String = ""
        Public Property LabelFont As Font
        Public Property TickTextFont As Font
        Public Property Reversed As Boolean
        Public Property TicksLabelAngle As Single
        Public Property TickTextNextToAxis As Boolean
        Public Property FlipTicksLabel As Boolean
        Public Property LabelOffset As Single
        Public Property LabelOffsetAbsolute As Boolean
        Public Property HideTickText As Boolean

        Public Sub New(min As Double, max As Double)
            WorldMin = min
            WorldMax = max
        End Sub

        ''' <summary>Widens this axis to take in another's range.</summary>
        Public Sub LUB(other As Axis)
            WorldMin = Math.Min(WorldMin, other.WorldMin)
            WorldMax = Math.Max(WorldMax, other.WorldMax)
        End Sub

        ''' <summary>Places a world value on a pixel span from start to finish.</summary>
        Public Function WorldToPhysical(value As Double, start As Single, finish As Single) As Single
            Dim span As Double = WorldMax - WorldMin
            Dim f As Double = If(span = 0, 0.5, (value - WorldMin) / span)
            If Reversed Then f = 1 - f
            Return CSng(start + f * (finish - start))
        End Function
    End Class

    Public Interface IDrawable
    End Interface

    Public Class Grid
        Implements IDrawable
    End Class

    ''' <summary>What line and step plots share: their data, label and pen.</summary>
    Public Class BaseSequencePlot
        Implements IDrawable
        Public Property AbscissaData As Object
        Public Property DataSource As Object
        Public Property Label As String = ""
        Public Property Pen As New Pen(Color.Black)

        Public Property Color As Color
            Get
                Return Pen.Color
            End Get
            Set(value As Color)
                Pen.Color = value
            End Set
        End Property

        ''' <summary>Abscissa values as numbers: dates become their ticks, no abscissa gives 0, 1, 2...</summary>
        Public Function XValues() As Double()
            Dim ys As Array = DataSource
            If AbscissaData Is Nothing Then Return Enumerable.Range(0, ys.Length).Select(Function(i) CDbl(i)).ToArray()
            Return CType(AbscissaData, IEnumerable).Cast(Of Object)().Select(Function(v) If(TypeOf v Is DateTime, CDbl(CType(v, DateTime).Ticks), CDbl(v))).ToArray()
        End Function

        Public Function YValues() As Double()
            Return CType(DataSource, IEnumerable).Cast(Of Object)().Select(Function(v) CDbl(v)).ToArray()
        End Function

        Public Function SuggestXAxis() As Axis
            Dim xs = XValues()
            If xs.Length = 0 Then Return New Axis(0, 1)
            Return New Axis(xs.Min(), xs.Max())
        End Function

        Public Function SuggestYAxis() As Axis
            Dim ys = YValues().Where(Function(v) Not Double.IsNaN(v)).ToArray()
            If ys.Length = 0 Then Return New Axis(0, 1)
            Return New Axis(ys.Min(), ys.Max())
        End Function
    End Class

    Public Class LinePlot
        Inherits BaseSequencePlot
    End Class

    ''' <summary>A plot drawn as steps: each value holds until the next abscissa.</summary>
    Public Class StepPlot
        Inherits BaseSequencePlot
    End Class

    Public Class LegendBase
        Public Enum BorderType
            None
            Line
            Shadow
        End Enum
        Public Property BorderStyle As BorderType
    End Class

    Public Class Legend
        Inherits LegendBase
        Public Enum Placement
            Inside
            Outside
        End Enum
        Public Property VerticalEdgePlacement As Placement
        Public Property HorizontalEdgePlacement As Placement
        Public Property YOffset As Integer
        Public Property XAxisPosition As PlotSurface2D.XAxisPosition
        Public Property YAxisPosition As PlotSurface2D.YAxisPosition

        Public Sub AttachTo(xPosition As PlotSurface2D.XAxisPosition, yPosition As PlotSurface2D.YAxisPosition)
            XAxisPosition = xPosition
            YAxisPosition = yPosition
        End Sub
    End Class

    Public Class PlotSurface2D
        Public Enum XAxisPosition
            Top = 1
            Bottom = 2
        End Enum
        Public Enum YAxisPosition
            Left = 1
            Right = 2
        End Enum
        Public Property SmoothingMode As Drawing2D.SmoothingMode
    End Class

End Namespace
