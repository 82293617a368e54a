Public Interface IclsCertificados

    Function ListarCertificadosPessoais() As String

End Interface
