' Parses a parameter XML string into one XmlDocument and answers lookups by element name through
' the XPath "//name", which matches at any depth. IniciaXMLReader must run first, because every
' reader uses the document it builds. The single-value readers take the first match in document
' order.
Imports System.Xml
Class clsXMLParam
    Private docPtr As XmlDocument

    Public Sub IniciaXMLReader(StringXMLParam As String)
        Geral.LiberarZerar(docPtr)
        docPtr = New XmlDocument()
        docPtr.LoadXml(StringXMLParam)
    End Sub
    Public Function LerValorTAG(NomeTAG As String) As String
        ' Reads the text of the first match's first child and strips CR-LF pairs. An absent tag,
        ' or an element with no children, throws NullReferenceException.
        Return docPtr.SelectSingleNode("//" & NomeTAG).FirstChild.InnerText.Replace(vbCrLf, "")
    End Function
    Public Function RetornaXMLNode(NomeTAG As String) As XmlNode
        ' Nothing when the tag is absent.
        Return docPtr.SelectSingleNode("//" & NomeTAG)
    End Function
    Public Function LerAtributoTAG(NomeTAG As String, NomeAtributo As String) As String
        Return docPtr.SelectSingleNode("//" & NomeTAG).Attributes(NomeAtributo).InnerText.Replace(vbCrLf, "")
    End Function
    ''' <summary>
    ''' Maps child names to their text for the first match only, so
    ''' &lt;P&gt;&lt;A&gt;1&lt;/A&gt;&lt;B&gt;2&lt;/B&gt;&lt;/P&gt; gives {A:1, B:2}. outparam must
    ''' be non-null, and a repeated child name makes Dictionary.Add throw.
    ''' </summary>
    Public Function LerTAGsVALOR(NomeTAG As String, ByRef outparam As Dictionary(Of String, String)) As Boolean
        Dim lNodeList As XmlNodeList = Nothing
        Dim lNodeListF As XmlNodeList = Nothing
        Dim i As Integer = 0
        lNodeList = docPtr.SelectNodes("//" & NomeTAG)
        outparam.Clear()
        If lNodeList.Count > 0 Then
            lNodeListF = lNodeList.Item(0).ChildNodes
            For i = 0 To lNodeListF.Count - 1
                outparam.Add(lNodeListF.Item(i).Name, lNodeListF.Item(i).FirstChild.InnerText)
            Next
        End If
        Return lNodeList.Count > 0
    End Function
    ''' <summary>
    ''' Collects pairs from every match, in document order, into a list that keeps duplicates. Two
    ''' &lt;I&gt;&lt;N&gt;5&lt;/N&gt;&lt;/I&gt; elements give (N,5) twice.
    ''' </summary>
    Public Function LerTodasTAGsVALOR(NomeTAG As String, ByRef outparam As List(Of KeyValuePair(Of String, String))) As Boolean
        Dim lNodeList As XmlNodeList = Nothing
        Dim lNodeListF As XmlNodeList = Nothing
        Dim i As Integer = 0
        Dim qi As Integer = 0
        lNodeList = docPtr.SelectNodes("//" & NomeTAG)
        outparam.Clear()
        If lNodeList.Count > 0 Then
            For qi = 0 To lNodeList.Count - 1
                lNodeListF = lNodeList.Item(qi).ChildNodes
                For i = 0 To lNodeListF.Count - 1
                    outparam.Add(New KeyValuePair(Of String, String)(lNodeListF.Item(i).Name, lNodeListF.Item(i).FirstChild.InnerText))
                Next
            Next
        End If
        Return lNodeList.Count > 0
    End Function
End Class
