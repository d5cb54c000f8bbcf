Imports System
Imports System.Text.RegularExpressions

Public Module TextTools
    ''' <summary>
    ''' For each list1 entry, returns the list2 entry with the highest similarity. The result has
    ''' list1's length and order, and one list2 entry may be returned for several list1 entries.
    ''' list2 must not be empty, because Max throws on an empty list.
    ''' </summary>
    Public Function matchLists(ByVal list1 As List(Of String), ByVal list2 As List(Of String)) As List(Of String)
        Dim matchingList As New List(Of String)
        For i = 0 To list1.Count - 1
            ' --- Create the list of similarity values corresponding to list1(i)

            Dim simList As New List(Of Single)

            For j = 0 To list2.Count - 1
                Dim sim As Single = GetSimilarity(list1(i), list2(j))
                simList.Add(sim)
            Next

            ' --- Find the closest match, which corresponds to the higher similarity factor
            Dim closest As Single = simList.Max
            ' IndexOf returns the first position of the maximum, so ties go to the earliest list2
            ' entry.
            Dim index As Integer = simList.IndexOf(closest)

            ' --- Add this to the matching list
            matchingList.Add(list2(index))
            simList.Clear()
            simList = Nothing
        Next

        Return matchingList
    End Function

    ''' <summary>
    ''' Returns the list1 entries with no equal entry in list2, in list1 order. A duplicate in list1
    ''' is reported once per occurrence.
    ''' </summary>
    Public Function unmatchedList(ByVal list1 As List(Of String), ByVal list2 As List(Of String)) As List(Of String)
        Dim unmatchedLists As New List(Of String)


        For i = 0 To list1.Count - 1
            Dim found As Boolean = False
            For j = 0 To list2.Count - 1
                If list1(i) = list2(j) Then
                    found = True
                    Exit For
                End If
            Next
            If found = False Then unmatchedLists.Add(list1(i))
        Next

        Return unmatchedLists
    End Function
    ''' <summary>
    ''' Returns 1 minus the edit distance divided by the longer length, which gives 0 to 1. For
    ''' example, "kitten" against "sitting" has distance 3 and longer length 7, so the result is 1 -
    ''' 3/7, about 0.571. Two empty strings give 1.
    ''' </summary>
    Public Function GetSimilarity(ByVal string1 As String, ByVal string2 As String) As Single
        Dim dis As Single = (ComputeDistance(string1, string2))
        Dim maxLen As Single = string1.Length

        If maxLen < string2.Length Then
            maxLen = string2.Length
        End If

        If maxLen = 0 Then
            Return 1.0F
        Else
            Return 1.0F - dis / maxLen
        End If
    End Function

    ''' <summary>
    ''' Computes the Levenshtein edit distance, where each insertion, deletion or substitution costs
    ''' 1. The cell d(i, j) holds the distance between the first i characters of s and the first j
    ''' characters of t. Each cell takes the smallest of three values: the cell above plus 1, the
    ''' cell to the left plus 1, and the diagonal cell plus cost.
    ''' </summary>
    Private Function ComputeDistance(ByVal s As String, ByVal t As String) As Integer
        Dim n As Integer = s.Length
        Dim m As Integer = t.Length
        ' VB array bounds are upper bounds, so this is (n+1) by (m+1), which leaves room for row 0
        ' and column 0 that stand for the empty prefix.
        Dim d As Integer(,) = New Integer(n, m) {}
        Dim cost As Integer = 0
        ' Step 1

        If n = 0 Then
            ' An empty string needs one insertion for every character of the other string.
            Return m
        End If

        If m = 0 Then
            Return n
        End If
        ' Step 2
        Dim i As Integer = 0
        Dim j As Integer = 0

        ' Turning a prefix of length i into the empty string costs i deletions. The loop below
        ' fills row 0 the same way with insertions.
        While i <= n
            d(i, 0) = i
            i += 1
        End While

        While j <= m
            d(0, j) = j
            j += 1
        End While
        ' Step 3

        For i = 1 To n
            'Step 4

            For j = 1 To m
                ' Step 5
                cost = If(t.Substring(j - 1, 1) = s.Substring(i - 1, 1), 0, 1)
                ' Step 6
                d(i, j) = Math.Min(d(i - 1, j) + 1, Math.Min(d(i, j - 1) + 1, d(i - 1, j - 1) + cost))
            Next
        Next
        ' Step 7
        Return d(n, m)
    End Function
    ''' <summary>
    ''' The markers are put into the pattern unescaped, so regex characters such as ( . [ | in them
    ''' act as regex syntax. Use Regex.Escape on them to match them literally. The lazy .+? returns
    ''' the shortest text of at least one character and does not cross a line break. The lookarounds
    ''' keep both markers out of each result.
    ''' </summary>
    Public Function ReadBetweenMarkers(ByVal InputString As String, ByVal startMarker As String, ByVal endMarker As String) As List(Of String)

        Dim listOfResults As New List(Of String)

        ' Create the search string
        Dim regExp As String = "(?<=" & startMarker & ").+?(?=" & endMarker & ")"

        For Each foundMatch As Match In Regex.Matches(InputString, regExp)
            Dim val As String = foundMatch.Groups(0).Value
            listOfResults.Add(val)
        Next

        ReadBetweenMarkers = listOfResults
    End Function
    Public Function singleReadBetweenMarkers(ByVal InputString As String, ByVal startMarker As String, ByVal endMarker As String) As String
        Dim listOfResults As New List(Of String)
        Dim regExp As String = "(?<=" & startMarker & ").+?(?=" & endMarker & ")"
        For Each foundMatch As Match In Regex.Matches(InputString, regExp)
            Dim val As String = foundMatch.Groups(0).Value
            listOfResults.Add(val)
        Next

        ' Returns "-1" when no match is found and also when more than one is found.
        If listOfResults.Count <> 1 Then Return "-1"

        Return listOfResults(0)
    End Function
    ''' <summary>
    ''' Turns the named HTML entities for U+00C0 to U+00FF into their characters, except U+00D7 and
    ''' U+00F7. Replace compares case, so &amp;Agrave; and &amp;agrave; give different letters.
    ''' Other entities, such as &amp;amp;, stay unchanged.
    ''' </summary>
    Public Function replaceHtmlSymbols(ByVal inputString As String) As String
        '00C0 	&Agrave; 	À 	capital a, grave accent
        inputString = inputString.Replace("&Agrave;", "À")
        '00C1 	&Aacute; 	Á 	capital a, acute accent
        inputString = inputString.Replace("&Aacute;", "Á")
        '00C2 	&Acirc; 	Â 	capital a, circumflex accent
        inputString = inputString.Replace("&Acirc;", "Â")
        '00C3 	&Atilde; 	Ã 	capital a, tilde
        inputString = inputString.Replace("&Atilde;", "Ã")
        '00C4 	&Auml; 	Ä 	capital a, umlaut mark
        inputString = inputString.Replace("&Auml;", "Ä")
        '00C5 	&Aring; 	Å 	capital a, ring
        inputString = inputString.Replace("&Aring;", "Å")
        '00C6 	&AElig; 	Æ 	capital ae
        inputString = inputString.Replace("&AElig;", "Æ")
        '00C7 	&Ccedil; 	Ç 	capital c, cedilla
        inputString = inputString.Replace("&Ccedil;", "Ç")
        '00C8 	&Egrave; 	È 	capital e, grave accent
        inputString = inputString.Replace("&Egrave;", "È")
        '00C9 	&Eacute; 	É 	capital e, acute accent
        inputString = inputString.Replace("&Eacute;", "É")
        '00CA 	&Ecirc; 	Ê 	capital e, circumflex accent
        inputString = inputString.Replace("&Ecirc;", "Ê")
        '00CB 	&Euml; 	Ë 	capital e, umlaut mark
        inputString = inputString.Replace("&Euml;", "Ë")
        '00CC 	&Igrave; 	Ì 	capital i, grave accent
        inputString = inputString.Replace("&Igrave;", "Ì")
        '00CD 	&Iacute; 	Í 	capital i, acute accent
        inputString = inputString.Replace("&Iacute;", "Í")
        '00CE 	&Icirc; 	Î 	capital i, circumflex accent
        inputString = inputString.Replace("&Icirc;", "Î")
        '00CF 	&Iuml; 	Ï 	capital i, umlaut mark
        inputString = inputString.Replace("&Iuml;", "Ï")
        '00D0 	&ETH; 	Ð 	capital eth, Icelandic
        inputString = inputString.Replace("&ETH;", "Ð")
        '00D1 	&Ntilde; 	Ñ 	capital n, tilde
        inputString = inputString.Replace("&Ntilde;", "Ñ")
        '00D2 	&Ograve; 	Ò 	capital o, grave accent
        inputString = inputString.Replace("&Ograve;", "Ò")
        '00D3 	&Oacute; 	Ó 	capital o, acute accent
        inputString = inputString.Replace("&Oacute;", "Ó")
        '00D4 	&Ocirc; 	Ô 	capital o, circumflex accent
        inputString = inputString.Replace("&Ocirc;", "Ô")
        '00D5 	&Otilde; 	Õ 	capital o, tilde
        inputString = inputString.Replace("&Otilde;", "Õ")
        '00D6 	&Ouml; 	Ö 	capital o, umlaut mark
        inputString = inputString.Replace("&Ouml;", "Ö")
        '00D8 	&Oslash; 	Ø 	capital o, slash
        inputString = inputString.Replace("&Oslash;", "Ø")
        '00D9 	&Ugrave; 	Ù 	capital u, grave accent
        inputString = inputString.Replace("&Ugrave;", "Ù")
        '00DA 	&Uacute; 	Ú 	capital u, acute accent
        inputString = inputString.Replace("&Uacute;", "Ú")
        '00DB 	&Ucirc; 	Û 	capital u, circumflex accent
        inputString = inputString.Replace("&Ucirc;", "Û")
        '00DC 	&Uuml; 	Ü 	capital u, umlaut mark
        inputString = inputString.Replace("&Uuml;", "Ü")
        '00DD 	&Yacute; 	Ý 	capital y, acute accent
        inputString = inputString.Replace("&Yacute;", "Ý")
        '00DE 	&THORN; 	Þ 	capital THORN, Icelandic
        inputString = inputString.Replace("&THORN;", "Þ")
        '00DF 	&szlig; 	ß 	small sharp s, German
        inputString = inputString.Replace("&szlig;", "ß")
        '00E0 	&agrave; 	à 	small a, grave accent
        inputString = inputString.Replace("&agrave;", "à")
        '00E1 	&aacute; 	á 	small a, acute accent
        inputString = inputString.Replace("&aacute;", "á")
        '00E2 	&acirc; 	â 	small a, circumflex accent
        inputString = inputString.Replace("&acirc;", "â")
        '00E3 	&atilde; 	ã 	small a, tilde
        inputString = inputString.Replace("&atilde;", "ã")
        '00E4 	&auml; 	ä 	small a, umlaut mark
        inputString = inputString.Replace("&auml;", "ä")
        '00E5 	&aring; 	å 	small a, ring
        inputString = inputString.Replace("&aring;", "å")
        '00E6 	&aelig; 	æ 	small ae
        inputString = inputString.Replace("&aelig;", "æ")
        '00E7 	&ccedil; 	ç 	small c, cedilla
        inputString = inputString.Replace("&ccedil;", "ç")
        '00E8 	&egrave; 	è 	small e, grave accent
        inputString = inputString.Replace("&egrave;", "è")
        '00E9 	&eacute; 	é 	small e, acute accent
        inputString = inputString.Replace("&eacute;", "é")
        '00EA 	&ecirc; 	ê 	small e, circumflex accent
        inputString = inputString.Replace("&ecirc;", "ê")
        '00EB 	&euml; 	ë 	small e, umlaut mark
        inputString = inputString.Replace("&euml;", "ë")
        '00EC 	&igrave; 	ì 	small i, grave accent
        inputString = inputString.Replace("&igrave;", "ì")
        '00ED 	&iacute; 	í 	small i, acute accent
        inputString = inputString.Replace("&iacute;", "í")
        '00EE 	&icirc; 	î 	small i, circumflex accent
        inputString = inputString.Replace("&icirc;", "î")
        '00EF 	&iuml; 	ï 	small i, umlaut mark
        inputString = inputString.Replace("&iuml;", "ï")
        '00F0 	&eth; 	ð 	small eth, Icelandic
        inputString = inputString.Replace("&eth;", "ð")
        '00F1 	&ntilde; 	ñ 	small n, tilde
        inputString = inputString.Replace("&ntilde;", "ñ")
        '00F2 	&ograve; 	ò 	small o, grave accent
        inputString = inputString.Replace("&ograve;", "ò")
        '00F3 	&oacute; 	ó 	small o, acute accent
        inputString = inputString.Replace("&oacute;", "ó")
        '00F4 	&ocirc; 	ô 	small o, circumflex accent
        inputString = inputString.Replace("&ocirc;", "ô")
        '00F5 	&otilde; 	õ 	small o, tilde
        inputString = inputString.Replace("&otilde;", "õ")
        '00F6 	&ouml; 	ö 	small o, umlaut mark
        inputString = inputString.Replace("&ouml;", "ö")
        '00F8 	&oslash; 	ø 	small o, slash
        inputString = inputString.Replace("&oslash;", "ø")
        '00F9 	&ugrave; 	ù 	small u, grave accent
        inputString = inputString.Replace("&ugrave;", "ù")
        '00FA 	&uacute; 	ú 	small u, acute accent
        inputString = inputString.Replace("&uacute;", "ú")
        '00FB 	&ucirc; 	û 	small u, circumflex accent
        inputString = inputString.Replace("&ucirc;", "û")
        '00FC 	&uuml; 	ü 	small u, umlaut mark
        inputString = inputString.Replace("&uuml;", "ü")
        '00FD 	&yacute; 	ý 	small y, acute accent
        inputString = inputString.Replace("&yacute;", "ý")
        '00FE 	&thorn; 	þ 	small thorn, Icelandic
        inputString = inputString.Replace("&thorn;", "þ")
        '00FF 	&yuml; 	ÿ 	small y, umlaut mark
        inputString = inputString.Replace("&yuml;", "ÿ")
        Return inputString
    End Function

    ''' <summary>
    ''' Each character of initialList is replaced by the character at the same index in newList, so
    ''' the two strings must stay equal in length and aligned. The apostrophe and slash become "-"
    ''' and the space becomes "_". Characters that are not listed, such as Æ or ß, pass through
    ''' unchanged.
    ''' </summary>
    Public Function replaceUnicodeChars(ByVal Name As String) As String
        Dim initialList As String = "'/ ÀÁÂÃÄÅàáâãäåÒÓÔÕÖØòóôõöøÈÉÊËèéêëÌÍÎÏìíîïÙÚÛÜùúûüÿÑñÇç"
        Dim newList =     "--_AAAAAAaaaaaaOOOOOOooooooEEEEeeeeIIIIiiiiUUUUuuuuyNnCc"

        For i = 0 To initialList.Length - 1
            Name = Name.Replace(initialList(i), newList(i))
        Next

        Return Name
    End Function

End Module
