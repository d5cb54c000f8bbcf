Imports System.Globalization
Imports CommonTools

''' <summary>
''' ChartExample file1.txt [file2.txt ...]: reads "date,value" lines from each file and shows them
''' in one chart window, one series per file.
''' </summary>
Module Program
    Function Main(ByVal args() As String) As Integer
        If args.Length = 0 Then
            Console.Error.WriteLine("usage: ChartExample series1.txt [series2.txt ...]")
            Return 2
        End If
        Dim xs As New List(Of Date()), ys As New List(Of Single()), names As New List(Of String), units As New List(Of String), colors As New List(Of Color)
        Dim palette() As Color = {Color.Red, Color.Blue, Color.Green, Color.Orange, Color.Purple}
        For Each file As String In args
            If Not IO.File.Exists(file) Then
                Console.Error.WriteLine("Missing input file: " & file)
                Return 1
            End If
            ' Lines without a comma, such as blank lines, are skipped. Field 0 is the date and
            ' field 1 the value, and any further fields are ignored.
            Dim rows = IO.File.ReadAllLines(file).Where(Function(l) l.Contains(",")).Select(Function(l) l.Split(","c)).ToList()
            ' Parsing uses the invariant culture, so "1.5" reads the same on any machine locale. A
            ' line that does not parse throws and ends the program.
            xs.Add(rows.Select(Function(r) Date.Parse(r(0), CultureInfo.InvariantCulture)).ToArray())
            ys.Add(rows.Select(Function(r) Single.Parse(r(1), CultureInfo.InvariantCulture)).ToArray())
            names.Add(Path.GetFileNameWithoutExtension(file))
            units.Add("")
            ' Colours cycle through the palette: the sixth file is red again, since 5 Mod 5 = 0.
            colors.Add(palette(colors.Count Mod palette.Length))
        Next
        ' Application.Run blocks until the chart window is closed, and only then does Main return
        ' 0.
        Application.Run(New frmShapeGraph(xs, ys, names, units, colors) With {.Text = String.Join(", ", names)})
        Return 0
    End Function
End Module
