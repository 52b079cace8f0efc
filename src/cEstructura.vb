Namespace Calculos
    Public Class cEstructura

        ''' <summary>
        ''' Message holds "true|" on success or "false|" followed by the error text, and sResultDt
        ''' below uses the same convention.
        ''' </summary>
        Public Structure sResult
            Public IsValid As Boolean
            Public Message As String
            Public Valor As String
        End Structure

        Public Structure sResultDt
            Public IsValid As Boolean
            Public Message As String
            Public dtValor As DataTable
        End Structure

    End Class
End Namespace
