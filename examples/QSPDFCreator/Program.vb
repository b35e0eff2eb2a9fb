' Junta os documentos dados na linha de comando em um PDF: Program doc1 [doc2 ...] saida.pdf
Module Program
    Sub Main(args As String())
        Dim entradas As String = String.Join(";", args, 0, args.Length - 1)
        Using gerador As New QSPDFCreator.clsPDFCreator
            Console.WriteLine(gerador.GerarPDF(entradas, IO.Path.GetFullPath(args(args.Length - 1))))
        End Using
    End Sub
End Module
