''' <summary>
''' Abstract holder of the payment-type enumeration that derived payment classes reuse; it cannot be
''' instantiated directly.
''' </summary>
Public MustInherit Class PagamentiBase
    Public Enum PagamentiBase_Tipo As Short
        Nessuno = -1
        Contanti = 1
        RiBa = 2
        Assegno = 3
        Bonifico = 4
        RID = 5
    End Enum

    Protected Sub New()
    End Sub

End Class
