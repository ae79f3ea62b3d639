Namespace Funcion
    ''' <summary>Held by RangoComprobante as the field funcion; none of its members is called.</summary>
    Public Class Funcion
    End Class
End Namespace
