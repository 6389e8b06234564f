Namespace Funcion

    ''' <summary>
    ''' Declares no members; like Cadenas below, it adds nothing beyond Object.
    ''' </summary>
    Public Class Funcion
    End Class

    Public Class Cadenas
    End Class

End Namespace
