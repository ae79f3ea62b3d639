' A front end's part: with the connection setting BD_CONEXION, register two PCs of company 1 and list them.
Module Program
    Sub Main()
        Dim rango As New RangoComprobante()
        Console.WriteLine("Insertar 192.0.2.10: " & rango.Insertar("192.0.2.10", "Caja", "PC1", 1, 1, 1))
        Console.WriteLine("Insertar 192.0.2.11: " & rango.Insertar("192.0.2.11", "Deposito", "PC2", 1, 1, 2))
        For Each fila As DataRow In rango.DsRecorrerCodigo(1).Rows
            Console.WriteLine("PC " & fila("IP") & ", sucursal " & fila("CODSUCURSAL"))
        Next
    End Sub
End Module
