Public Interface IclsPDF

    Function Assinar(ByVal Parametros As String) As String

End Interface
