Namespace SentAuditoria

    ''' <summary>
    ''' An empty class: it declares no members, so its instances carry no state.
    ''' </summary>
    Public Class Auditoria
    End Class

End Namespace
