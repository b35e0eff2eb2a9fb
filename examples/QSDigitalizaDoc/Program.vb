' Exemplo: QSDigitalizaDocExample.exe <FileMode|WebMode> <pasta ou url> <OnlyTIF|OnlyPDF|TIFOrPDF>
' Mostra o dialogo de digitalizacao e imprime o que o chamador le dele ao final.
Imports QSDigitalizaDoc

Module Program

    Sub Main(ByVal args() As String)
        Dim frm As New FrmDigitalizaDoc
        frm.WorkMode = [Enum].Parse(GetType(clQSDigitalizaMode), args(0))
        frm.Destination = args(1)
        frm.SaveTypeMode = [Enum].Parse(GetType(clQSDigitalizaSaveTypeMode), args(2))
        frm.ShowDialog()
        Console.WriteLine("Retorno: {0} ({1})", frm.Retorno, CType(frm.Retorno, clQSDigitalizaDocRetornoEnum))
        Console.WriteLine("NomeArquivoImagem: {0}", frm.NomeArquivoImagem)
        Console.WriteLine("Conteudo: {0} caracteres", If(frm.Conteudo, "").Length)
        'O dialogo entrega o PDF em Conteudo (Base64) e apaga o arquivo: o chamador o grava onde quiser
        If frm.Conteudo <> "" AndAlso Not IO.File.Exists(frm.NomeArquivoImagem) Then
            IO.File.WriteAllBytes(frm.NomeArquivoImagem, Convert.FromBase64String(frm.Conteudo))
        End If
    End Sub

End Module
