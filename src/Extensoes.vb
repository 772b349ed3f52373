''' <summary>
''' Extension that formats a Decimal as "R$ " plus culture-dependent grouped two-decimal text.
''' </summary>
Public Module Extensoes

    <Extension()>
    Public Function ToMoneyFormat(ByVal byValor As Decimal) As String
        Return "R$ " & Format(byValor, "###,###,##0.00")
    End Function

End Module
