Imports System
Imports System.Text
Imports System.Xml.Serialization
Imports System.IO
Imports System.Xml
Imports System.Collections.Generic

Public Module XmlTools

    ''' <summary>
    ''' _obj must not be Nothing, because its runtime type selects the serializer. It is replaced by
    ''' a new deserialized instance through ByRef.
    ''' </summary>
    Public Sub openObjectFromXML(ByRef _obj As Object, ByVal fileName As String)
        ' --- Load the configuration file 
        Using myReader As New StreamReader(fileName)
            Dim mySerializer As XmlSerializer = New XmlSerializer(_obj.GetType())

            ' --- Reload the settings with the loaded values
            _obj = mySerializer.Deserialize(myReader)
            myReader.Close()
        End Using
    End Sub

    ''' <summary>
    ''' The object is serialized in memory first, so a failed serialization leaves the file as it was.
    ''' </summary>
    Public Sub saveConfigToXML(ByVal fileName As String, ByVal myObject As Object)
        Using myBuffer As New MemoryStream, myWriter As New StreamWriter(myBuffer)
            Dim mySerializer As XmlSerializer = New XmlSerializer(myObject.GetType())

            mySerializer.Serialize(myWriter, myObject)
            myWriter.Close()
            File.WriteAllBytes(fileName, myBuffer.ToArray())
        End Using
    End Sub

    ''' <summary>
    ''' Each matching element must have a child node; its first child's Value is the sort key. Sort
    ''' uses the default string comparer.
    ''' </summary>
    Public Function xmlGetSortedList(ByRef xmlDoc As XmlDocument, ByVal elementToSortName As String) As List(Of String)
        Dim xmlNList As XmlNodeList
        xmlNList = xmlDoc.GetElementsByTagName(elementToSortName)
        Dim sortedList As New List(Of String)

        For i = 0 To xmlNList.Count - 1
            sortedList.Add(xmlNList(i).ChildNodes(0).Value)
        Next i

        sortedList.Sort()
        Return sortedList
    End Function

    ''' <summary>
    ''' Rewrites the file so that the parents of the key elements appear in key order. There must be
    ''' at least one key element, and each one must have its own parent so that index k lines up in
    ''' both lists. Nodes with duplicate keys each appear once, in their original order.
    ''' </summary>
    Public Sub sortXml(ByVal xmlDocSourceFile As String, ByVal xmlDocDestinationFile As String, ByVal elementToSortName As String)
        ' ---- Initialize the XmlDocument 
        Dim xmlDoc As New XmlDocument
        ' A Nothing resolver stops the document from fetching external DTDs or entities while
        ' loading.
        xmlDoc.XmlResolver = Nothing
        xmlDoc.Load(xmlDocSourceFile)

        Dim xmlDocSorted As New XmlDocument
        ' The deep clone keeps the same node order, so index positions from xmlDoc also match
        ' xmlDocSorted.
        xmlDocSorted = DirectCast(xmlDoc.Clone, XmlDocument)

        Dim myXmlNList, parentXmlNList As XmlNodeList

        myXmlNList = xmlDoc.GetElementsByTagName(elementToSortName)
        parentXmlNList = xmlDoc.GetElementsByTagName(myXmlNList.Item(0).ParentNode.Name)

        ' ---- Sort by ElementName
        Dim sortedList As List(Of String) = xmlGetSortedList(xmlDoc, elementToSortName)
        Dim mySortedXmlNList, parentSortedXmlNList As XmlNodeList

        mySortedXmlNList = xmlDocSorted.GetElementsByTagName(elementToSortName)
        parentSortedXmlNList = xmlDocSorted.GetElementsByTagName(mySortedXmlNList.Item(0).ParentNode.Name)

        ' All parents are taken to share the container of the first one.
        Dim myParentNode As XmlNode = parentSortedXmlNList.Item(0).ParentNode

        ' GetElementsByTagName returns a live list, so removal runs from the end to keep the
        ' remaining indexes valid.
        For j = parentSortedXmlNList.Count - 1 To 0 Step -1
            myParentNode.RemoveChild(parentSortedXmlNList(j))
        Next

        Dim placed As New List(Of Integer)
        For i = 0 To sortedList.Count - 1
            For k = 0 To myXmlNList.Count - 1
                If myXmlNList(k).ChildNodes(0).Value = sortedList(i) AndAlso Not placed.Contains(k) Then
                    Dim importNode As XmlNode = xmlDocSorted.ImportNode(parentXmlNList(k), True)
                    myParentNode.AppendChild(importNode)
                    placed.Add(k)
                    Exit For
                End If
            Next
        Next i

        xmlDocSorted.Save(xmlDocDestinationFile)
    End Sub

    Public Function appendElemAndValue(ByRef xmlDocument As XmlDocument, ByRef xmlParentNode As XmlNode, ByVal elemDescription As String, ByVal elemValue As String) As XmlNode
        ' An empty value is written as "(empty)". The new element is returned so that children can
        ' be added to it.
        If elemValue = "" Then elemValue = "(empty)"

        Dim xmlElem As XmlNode = xmlDocument.CreateElement(elemDescription)
        Dim xmlValue As XmlNode = xmlDocument.CreateTextNode(elemValue)

        xmlElem.AppendChild(xmlValue)
        xmlParentNode.AppendChild(xmlElem)

        appendElemAndValue = xmlElem
    End Function

    Public Sub appendAttributeToNode(ByRef xmlDoc As XmlDocument, ByRef xmlParent As XmlNode, ByVal description As String, ByVal value As String)
        Dim Attrib As XmlAttribute

        Attrib = xmlDoc.CreateAttribute(description)
        Attrib.Value = value

        xmlParent.Attributes.Append(Attrib)
    End Sub

    ''' <summary>
    ''' Keeps only the characters allowed by XML 1.0. Each Char is one UTF-16 unit, so AscW is at
    ''' most &amp;HFFFF and surrogate halves are dropped.
    ''' </summary>
    Public Function RemoveIllegalXMLCharacters(ByVal Content As String) As String
        ' --- remove any illegal xml characters that will make the xml data produced here not well constructured
        Dim newString As New StringBuilder()
        If Content Is Nothing OrElse Content = String.Empty Then
            Return String.Empty
        End If

        For i As Integer = 0 To Content.Length - 1
            Dim ch As Char = Content(i)
            Dim code As Integer = AscW(ch)
            ' This method accepts decimals and whitespace.
            If code = &H9 OrElse code = &HA OrElse code = &HD OrElse code >= &H20 AndAlso code <= &HD7FF OrElse code >= &HE000 AndAlso code <= &HFFFD OrElse code >= &H10000 AndAlso code <= &H10FFFF Then
                newString.Append(ch)
            End If
        Next
        Return newString.ToString()
    End Function

    ''' <summary>
    ''' Returns "-" for Nothing or empty input, so the written value is never empty.
    ''' </summary>
    Public Function stringToXml(ByVal inputString As String) As String
        If inputString Is Nothing Then
            Return "-"
        ElseIf inputString = "" Then
            Return "-"
        Else
            Return inputString
        End If
    End Function
End Module
