''' <summary>
''' Mandant properties the stock calculation reads by name; the same settings are read by number
''' elsewhere (ArticleValues.InstockVar.vb).
''' </summary>
Public Class PropertyMapping
    Public Class WebshopAllgemein
        Public Const ReferenzenAktivieren As Integer = 71135
        Public Const BestandBefore As Integer = 71146
        Public Const BestandBefore2 As Integer = 71151
        Public Const BestandBefore3 As Integer = 71152
    End Class

    Public Class Unterhaltungselektronik
        Public Const BelegmengeEinkaufspreis As Integer = 71144
    End Class
End Class
