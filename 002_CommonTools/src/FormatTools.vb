Imports System.Globalization

''' <summary>
''' Dates as text in the XML catalogue: one invariant format that stringToDate reads back to the
''' same date, to the tick.
''' </summary>
Public Module FormatTools
    Private Const DateFormat As String = "yyyy-MM-ddTHH:mm:ss.fffffff"

    Public Function dateToString(ByVal value As Date) As String
        Return value.ToString(DateFormat, CultureInfo.InvariantCulture)
    End Function

    Public Function stringToDate(ByVal text As String) As Date
        Return Date.Parse(text, CultureInfo.InvariantCulture)
    End Function
End Module
