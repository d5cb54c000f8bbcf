''' <summary>
''' Plot window that draws one or more time series on the left axis, with the legend shown.
''' </summary>
Public Class frmShapeGraph


    Public Sub New(ByVal _X As DateTime(), ByVal _Y As Single(), ByVal _description As String, ByVal _units As String)

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' AJoutez une initialisation quelconque après l'appel InitializeComponent().
        Dim serie0 As New SuperSerie(_description, LeftOrRight.LeftAxis, TopOrBottom.BottomAxis, Color.Red, Drawing2D.DashStyle.Solid, 1.0, _X, _Y, 0, 1, _units)
        Dim list0 As New List(Of SuperSerie)
        list0.Add(serie0)

        SuperChart1.ShowLegend = True

        SuperChart1.ListOfSeries = list0
        SuperChart1.Refresh()
    End Sub

    ''' <summary>
    ''' One series per index of _Xs; _Ys, _descriptions, _units and _colors need at least as many
    ''' entries.
    ''' </summary>
    Public Sub New(ByVal _Xs As List(Of DateTime()), ByVal _Ys As List(Of Single()), ByVal _descriptions As List(Of String), ByVal _units As List(Of String), ByVal _colors As List(Of Color))

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' AJoutez une initialisation quelconque après l'appel InitializeComponent().
        Dim list0 As New List(Of SuperSerie)
        Dim i As Integer
        For i = 0 To _Xs.Count - 1
            Dim serie0 As New SuperSerie(_descriptions(i), LeftOrRight.LeftAxis, TopOrBottom.BottomAxis, _colors(i), Drawing2D.DashStyle.Solid, 1.0, _Xs(i), _Ys(i), 0, 1, _units(i))

            list0.Add(serie0)
        Next

        SuperChart1.ShowLegend = True

        SuperChart1.ListOfSeries = list0
        SuperChart1.Refresh()
    End Sub

End Class
