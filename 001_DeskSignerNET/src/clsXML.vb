Imports System.Xml
''' <summary>
''' Holds one current element and one current sub-element, so callers must follow the order of
''' create, then attributes, then close.
''' </summary>
Class clsXML
    Private docPtr As XmlDocument
    Private DOMNodePtr As XmlNode
    Private Raiz As XmlNode
    Private elemento As XmlNode
    Private elemento2 As XmlNode
    Private atributo As XmlAttribute
    Private Pi As XmlProcessingInstruction

    Public Sub IniciaXMLWriter()
        ' Zera as variaveis auxiliares e cria o documento
        Geral.LiberarZerar(docPtr)
        Geral.LiberarZerar(DOMNodePtr)
        Geral.LiberarZerar(Raiz)
        Geral.LiberarZerar(elemento)
        Geral.LiberarZerar(elemento2)
        Geral.LiberarZerar(atributo)
        Geral.LiberarZerar(Pi)
        ' The declaration only names ISO-8859-1. RetornaXML returns a .NET string, so whoever
        ' writes it as bytes has to use that encoding to match.
        docPtr = New XmlDocument()
        ' Cria o PIpara o documento
        Pi = docPtr.CreateProcessingInstruction("xml", "version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "ISO-8859-1" & Chr(34))
        ' Insere o PI no documento
        DOMNodePtr = docPtr.AppendChild(Pi)
        ' Libera a variavel auxiliar
        Geral.LiberarZerar(Pi)
    End Sub

    ''' <summary>
    ''' A document takes a single root element. Calling this twice throws when the second one is
    ''' appended.
    ''' </summary>
    Public Sub InsereNoRAIZ(NoRaiz As String)
        ' Cria o elemento no pai
        Raiz = docPtr.CreateElement(NoRaiz)
        ' Insere o elemento no documento
        DOMNodePtr = docPtr.AppendChild(Raiz)
    End Sub

    Public Sub InsereTAG(NomeTAG As String, ValorTAG As String, bComAtributo As Boolean)
        ' Cria o elemento filho
        Geral.LiberarZerar(elemento)
        elemento = docPtr.CreateElement(NomeTAG)
        elemento.InnerText = ValorTAG
        ' With bComAtributo True the element stays pending. The next InsereATRIBUTO appends
        ' it, or it is lost if another tag is started first.
        If bComAtributo = False Then
            ' Insere o filho no Elemento Pai Raiz
            Raiz.AppendChild(elemento)
            ' Libera o elemento
            Geral.LiberarZerar(elemento)
        End If
    End Sub
    Public Sub InsereTAG(NomeTAG As String, ValorTAG As Long, bComAtributo As Boolean)
        InsereTAG(NomeTAG, ValorTAG.ToString, bComAtributo)
    End Sub
    Public Sub InsereTAG(NomeTAG As String)
        ' Cria o elemento filho
        Geral.LiberarZerar(elemento)
        elemento = docPtr.CreateElement(NomeTAG)
    End Sub
    ' Insere o atributo se existe um elemento a ser salvo
    Public Sub InsereATRIBUTO(NomeATRIBUTO As String, ValorATRIBUTO As String)
        ' Cria o atributo e insere seu valor
        atributo = docPtr.CreateAttribute(NomeATRIBUTO)
        atributo.Value = ValorATRIBUTO
        ' Acrescenta atributo ao elemento filho
        If IsNothing(elemento) = False Then
            ' An attribute with the same name replaces the earlier one. Appending the element
            ' again moves it to the end of the root instead of duplicating it.
            elemento.Attributes.SetNamedItem(atributo)
            ' Insere no Elemento Pai Raiz
            Raiz.AppendChild(elemento)
        Else
            Throw New ArgumentNullException("elemento nulo")
        End If
        ' Libera o atributo
        Geral.LiberarZerar(atributo)
    End Sub
    Public Sub InsereATRIBUTO(NomeATRIBUTO As String, ValorATRIBUTO As Long)
        InsereATRIBUTO(NomeATRIBUTO, ValorATRIBUTO.ToString)
    End Sub
    Public Sub InsereATRIBUTOhex(NomeATRIBUTO As String, ValorATRIBUTO As Long)
        ' Hex(255) gives "FF", with no prefix, and Hex(-1) gives "FFFFFFFFFFFFFFFF".
        InsereATRIBUTO(NomeATRIBUTO, Hex(ValorATRIBUTO))
    End Sub

    Public Sub InsereSUBTAG(NomeTAG As String, ValorTAG As Long, bComAtributo As Boolean)
        InsereSUBTAG(NomeTAG, ValorTAG.ToString, bComAtributo)
    End Sub
    ''' <summary>
    ''' Only creates the sub-element. InsereATRIBUTO_SUBTAG attaches it to the current element.
    ''' </summary>
    Public Sub InsereSUBTAG(NomeTAG As String, ValorTAG As String, bComAtributo As Boolean)
        ' Cria o 2o. elemento
        Geral.LiberarZerar(elemento2)
        elemento2 = docPtr.CreateElement(NomeTAG)
        elemento2.InnerText = ValorTAG
    End Sub
    Public Sub InsereATRIBUTO_SUBTAG(NomeATRIBUTO As String, ValorATRIBUTO As String)
        ' Cria o atributo e insere seu valor
        atributo = docPtr.CreateAttribute(NomeATRIBUTO)
        atributo.Value = ValorATRIBUTO
        ' Acrescenta atributo ao elemento2
        If IsNothing(elemento2) = False Then
            ' The parent element from InsereTAG must still be current here. It reaches the
            ' root only through FechaSUBTAG.
            elemento2.Attributes.SetNamedItem(atributo)
            ' Insere elemento2 no Elemento Pai
            elemento.AppendChild(elemento2)
        Else
            Throw New ArgumentNullException("elemento2 nulo")
        End If
        ' Libera o atributo
        Geral.LiberarZerar(atributo)
    End Sub
    Public Sub InsereATRIBUTO_SUBTAG(NomeATRIBUTO As String, ValorATRIBUTO As Long)
        InsereATRIBUTO_SUBTAG(NomeATRIBUTO, ValorATRIBUTO.ToString)
    End Sub
    ''' <summary>
    ''' Call once, after all sub-tags of the current element are done.
    ''' </summary>
    Public Sub FechaSUBTAG()
        ' Insere no Elemento Pai Raiz
        Raiz.AppendChild(elemento)
        ' Libera o elemento pai
        Geral.LiberarZerar(elemento)
        ' Libera o elemento_2
        Geral.LiberarZerar(elemento2)
    End Sub
    Public Sub RetornaXML(ByRef XMLSaida As String)

        Dim lStringAux As String = Nothing

        ' When formatXML yields Nothing, the unformatted XML is returned instead.
        lStringAux = Geral.formatXML(docPtr.OuterXml())
        If IsNothing(lStringAux) Then
            lStringAux = docPtr.OuterXml()
        End If

        XMLSaida = lStringAux
    End Sub
    ''' <summary>
    ''' All attributes are set before the single append, so a Nothing dictionary gives a plain
    ''' tag.
    ''' </summary>
    Public Sub InserirTAG2(NomeTAG As String, ValorTAG As String,
                           ByVal atributos As Dictionary(Of String, String))
        Geral.LiberarZerar(elemento)
        elemento = docPtr.CreateElement(NomeTAG)
        elemento.InnerText = ValorTAG
        If IsNothing(atributos) = False Then
            ' Cria o atributo e insere seu valor
            For Each qsAtributo As KeyValuePair(Of String, String) In atributos
                atributo = docPtr.CreateAttribute(qsAtributo.Key)
                atributo.Value = qsAtributo.Value
                ' Acrescenta atributo ao elemento filho
                If IsNothing(elemento) = False Then
                    elemento.Attributes.SetNamedItem(atributo)
                Else
                    Throw New ArgumentNullException("elemento nulo")
                End If
            Next
        End If
        Raiz.AppendChild(elemento)
        Geral.LiberarZerar(elemento)
    End Sub
    Public Sub InserirSUBTAG2(NomeTAG As String, NomeSUBTAG As String, ValorTAG As String,
                           ByVal atributos As Dictionary(Of String, String))
        Dim i As Integer
        Geral.LiberarZerar(elemento)
        Geral.LiberarZerar(elemento2)
        i = -1
        ' Picks the last NomeTAG in document order, at any depth.
        i = docPtr.SelectNodes("//" & NomeTAG).Count - 1
        If i >= 0 Then
            elemento2 = docPtr.SelectNodes("//" & NomeTAG).Item(i)
            elemento = docPtr.CreateElement(NomeSUBTAG)
            elemento.InnerText = ValorTAG
            If IsNothing(atributos) = False Then
                ' Cria o atributo e insere seu valor
                For Each qsAtributo As KeyValuePair(Of String, String) In atributos
                    atributo = docPtr.CreateAttribute(qsAtributo.Key)
                    atributo.Value = qsAtributo.Value
                    ' Acrescenta atributo ao elemento filho
                    If IsNothing(elemento) = False Then
                        elemento.Attributes.SetNamedItem(atributo)
                    Else
                        Throw New ArgumentNullException("elemento nulo")
                    End If
                Next
            End If
            elemento2.AppendChild(elemento)
        End If
        Geral.LiberarZerar(elemento)
        Geral.LiberarZerar(elemento2)
    End Sub

End Class
