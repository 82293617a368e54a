' Uso: assinar parametros.xml [licenca] | certificados [licenca]
Module Program

    ''' <summary>
    ''' The exit code only distinguishes usage: 0 whenever a command runs, even if the printed XML
    ''' reports an error code, and 1 for anything else.
    ''' </summary>
    Function Main(ByVal args As String()) As Integer
        If args.Length >= 2 AndAlso args(0) = "assinar" Then
            Dim oPDF As New DeskSignerSDKPDF.clsPDF()
            ' The licence is the optional last argument; without it Licenca stays Nothing, which
            ' the tests show ends in code 37 for assinar and 44 for certificados.
            oPDF.Licenca = If(args.Length > 2, args(2), Nothing)
            Console.WriteLine(oPDF.Assinar(IO.File.ReadAllText(args(1))))
        ElseIf args.Length >= 1 AndAlso args(0) = "certificados" Then
            Dim oCertificados As New DeskSignerSDKPDF.clsCertificados()
            oCertificados.Licenca = If(args.Length > 1, args(1), Nothing)
            Console.WriteLine(oCertificados.ListarCertificadosPessoais())
        Else
            Console.Error.WriteLine("Uso: DeskSignerSDKPDFExample assinar parametros.xml [licenca] | certificados [licenca]")
            Return 1
        End If
        Return 0
    End Function

End Module
