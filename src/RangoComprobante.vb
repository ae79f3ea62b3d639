' Runs SQL Server commands for a company's PC rows, branches, voucher ranges and provider stamps.
' Insertar, Eliminar and Modificar each change the PC table inside a named transaction; they
' return True after Commit and False after any failure. The other methods fill and return a
' DataTable. Every method opens the shared connection with ser.Abrir, points the shared command at
' it, and calls ser.Cerrar in Finally, so the connection is closed again after each call. Numeric
' keys are joined into the SQL text, while IP, name and description go in as parameters.
Imports System.Data.SqlClient
Public Class RangoComprobante
    Dim funcion As New Funcion.Funcion
    Dim ser As New BD.ABD

    ''' <summary>
    ''' One connection and one command are shared by every method. Each call sets the command's
    ''' connection, text and, where needed, parameters again, so calls on one instance must not
    ''' overlap.
    ''' </summary>
    Dim sqlc As New SqlConnection
    Dim cmd As New SqlCommand
    ''' <summary>
    ''' Holds the transaction of the latest write. The Catch blocks of that write use it for the
    ''' rollback.
    ''' </summary>
    Dim myTrans As SqlTransaction

    Dim sql As String


    ''' <summary>
    ''' The code listings fill dtCodigo and the description listings fill dtDescripcion. Each method
    ''' returns the field itself, so the next listing clears the rows of a table a caller may still
    ''' hold.
    ''' </summary>
    Dim dtCodigo As New DataTable("CODIGO")
    ''' <summary>
    ''' Rows.Clear removes only rows. Columns added by an earlier Fill with a different query stay
    ''' in the schema and come back empty.
    ''' </summary>
    Dim dtDescripcion As New DataTable("DESCRIPCION")
    Dim dr As SqlDataReader
    Dim da As SqlDataAdapter
    Dim ds As DataSet
    Dim dt As New DataTable

    'ME INSERTA LOS DATOS DE PC DE LA ADMINISTRACION
    Public Function Insertar(ByVal Codigo_Ip As String, ByVal Descripcion_Pc As String, ByVal Nombre_Pc As String, ByVal Codigo_De_Usuario As Long, ByVal Codigo_De_Empresa As Long, ByVal Codigo_Sucursal As Long) As Boolean


        ' Abrir and BeginTransaction come before the Try, so an exception there reaches the caller
        ' instead of returning False.
        Call Me.ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarPc")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        Try

            sql = ""
            ' The Long keys become digits in the text. With user 5, company 1 and branch 2 the
            ' text reads VALUES (5, 1, 2, @IP, @NOMBRE, @DESCRIPCION, GETDATE()), and FECGRA takes
            ' the server clock.
            sql = "INSERT INTO PC(CODUSUARIO, CODEMPRESA,CODSUCURSAL, IP, NOMBRE, DESCRIPCION, FECGRA) VALUES (" & Codigo_De_Usuario & ", " & Codigo_De_Empresa & ", " & Codigo_Sucursal & ", @IP, @NOMBRE, @DESCRIPCION, GETDATE())"

            cmd.CommandText = sql
            cmd.Parameters.Clear()
            ' If(x, String.Empty) sends '' for a Nothing argument, so the column gets an empty
            ' string, never NULL.
            cmd.Parameters.AddWithValue("@IP", If(Codigo_Ip, String.Empty))
            cmd.Parameters.AddWithValue("@NOMBRE", If(Nombre_Pc, String.Empty))
            cmd.Parameters.AddWithValue("@DESCRIPCION", If(Descripcion_Pc, String.Empty))
            cmd.ExecuteNonQuery()
            ' A failure in ExecuteNonQuery or in Commit lands in the Catch, which tries the
            ' rollback and returns False.
            myTrans.Commit()
            Return True
        Catch ex As Exception

            Try
                myTrans.Rollback("InsertarPc")
            Catch ex1 As Exception
                ' Any exception from the rollback is caught, such as InvalidOperationException once a
                ' broken connection has ended the transaction. Both branches return False.
                If (Not (myTrans.Connection Is Nothing)) Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function

    'ME ELIMINA UNA PC
    Public Function Eliminar(ByVal Codigo_De_Pc As String, ByVal Codigo_de_Empresa As Long) As Boolean


        Call Me.ser.Abrir(sqlc)
        ' The transaction name given here is the one Rollback passes below. The insert and update
        ' follow the same pattern with their own names.
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarPc")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            sql = ""
            sql = "DELETE FROM PC WHERE IP = @IP AND CODEMPRESA = " & Codigo_de_Empresa & ""

            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@IP", If(Codigo_De_Pc, String.Empty))
            ' Success means no exception was raised. The affected row count is not read, so an IP
            ' with no row for the company still returns True.
            cmd.ExecuteNonQuery()
            myTrans.Commit()
            Return True
        Catch ex As Exception

            Try
                myTrans.Rollback("EliminarPc")
            Catch ex1 As Exception
                If (Not (myTrans.Connection Is Nothing)) Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function

    'MODIFICAR LA PC 
    Public Function Modificar(ByVal Codigo_De_Pc As String, ByVal Nombre_De_Pc As String, ByVal Descripcion_De_Pc As String, ByVal Codigo_De_Usuario As Long, ByVal Codigo_De_Empresa As Long, ByVal Codigo_Sucursal As Long) As Boolean

        Call Me.ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "ModificarPc")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        Try

            sql = ""
            ' Rows are matched on IP and company, and CODUSUARIO, CODSUCURSAL and FECGRA are
            ' overwritten. As in Eliminar, True comes back even when no row matched.
            sql = "UPDATE PC SET DESCRIPCION = @DESCRIPCION, NOMBRE = @NOMBRE, CODUSUARIO = " & Codigo_De_Usuario & ", CODSUCURSAL = " & Codigo_Sucursal & ", FECGRA = GETDATE () WHERE IP = @IP and CodEmpresa = " & Codigo_De_Empresa & " "

            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@DESCRIPCION", If(Descripcion_De_Pc, String.Empty))
            cmd.Parameters.AddWithValue("@NOMBRE", If(Nombre_De_Pc, String.Empty))
            cmd.Parameters.AddWithValue("@IP", If(Codigo_De_Pc, String.Empty))
            ' The parameters are added in a different order than they appear in the text.
            ' SqlClient binds them by name, so the order does not matter.
            cmd.ExecuteNonQuery()
            myTrans.Commit()
            Return True
        Catch ex As Exception

            Try
                myTrans.Rollback("ModificarPc")
            Catch ex1 As Exception
                If (Not (myTrans.Connection Is Nothing)) Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function

    '-----------------------------------
    '-------- Pc en la Grilla ----------
    Public Function DsRecorrerCodigo(ByVal Codigo_De_Empresa As Long) As DataTable

        dtCodigo.Rows.Clear()

        Call Me.ser.Abrir(sqlc)
        sql = ""

        ' RTRIM removes trailing padding from IP. Rows are sorted by branch and then by IP, so a
        ' grid shows the PCs of one branch together.
        sql = "SELECT RTRIM(IP) AS IP, CODSUCURSAL, CODEMPRESA FROM PC WHERE CODEMPRESA = " & Codigo_De_Empresa & " ORDER BY CODSUCURSAL, IP"

        Try
            cmd.CommandText = sql
            cmd.Connection = sqlc
            da = New SqlDataAdapter(cmd)
            ' A failed query is raised to the caller after the connection is closed, so an empty
            ' table means no rows. This applies to every listing method below.
            da.Fill(dtCodigo)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtCodigo
    End Function

   ''' <summary>
   ''' Reads SUCURSAL, not RANGOSACTIVOS, so it returns every branch code of the company, whether or
   ''' not the branch has ranges.
   ''' </summary>
   Public Function DsRecorrerCodigoRANGOSACTIVOS(ByVal Codigo_De_Empresa As Long) As DataTable

    dtCodigo.Rows.Clear()

    Call Me.ser.Abrir(sqlc)
    sql = ""

    sql = "SELECT CODSUCURSAL FROM SUCURSAL WHERE CODEMPRESA = " & Codigo_De_Empresa & " ORDER BY CODSUCURSAL"

        Try
            cmd.CommandText = sql
            cmd.Connection = sqlc
            da = New SqlDataAdapter(cmd)
            da.Fill(dtCodigo)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtCodigo
    End Function


    Public Function recorrer_RANGOSACTIVOS(ByVal Codigo_De_Empresa As Long) As DataTable

        dtCodigo.Rows.Clear()

        Call Me.ser.Abrir(sqlc)
        sql = ""

        sql = "SELECT CODSUCURSAL FROM RANGOSACTIVOS WHERE /*CODRANGO= (SELECT MIN(CODRANGO) FROM RANGOSACTIVOS)AND*/" _
                & " CODEMPRESA = " & Codigo_De_Empresa _
                & " ORDER BY CODSUCURSAL"


        Try
            cmd.CommandText = sql
            cmd.Connection = sqlc
            da = New SqlDataAdapter(cmd)
            da.Fill(dtCodigo)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtCodigo
    End Function

    '---------------------------------------
    '-------- Descripcion de Pc ------------
    Public Function DsRecorrerDescripcion(ByVal codSucursal As Long, ByVal Codigo_De_Pc As String, ByVal Codigo_De_Empresa As Long) As DataTable
        dtDescripcion.Rows.Clear()

        Call Me.ser.Abrir(sqlc)
        sql = ""
        ' The comma join works as an inner join, so a PC whose branch has no SUCURSAL row is not
        ' returned. Because P.CODSUCURSAL must equal codSucursal, every row carries that branch
        ' code.
        sql = "SELECT RTRIM(P.IP) AS IP, RTRIM(P.NOMBRE) AS NOMBRE, RTRIM(P.DESCRIPCION) AS DESCRIPCION, ISNULL(P.CODSUCURSAL,0) AS CODSUCURSAL, RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL FROM PC P, SUCURSAL S WHERE P.IP = @IP AND P.CODEMPRESA = " & Codigo_De_Empresa & " AND P.CODSUCURSAL = S.CODSUCURSAL AND P.CODSUCURSAL = " & codSucursal & " "

        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@IP", If(Codigo_De_Pc, String.Empty))
            da = New SqlDataAdapter(cmd)
            da.Fill(dtDescripcion)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtDescripcion
    End Function

   Public Function DsRecorrerDescripcionRANGOSACTIVOS(ByVal codSucursal As Long, ByVal Codigo_De_Empresa As Long) As DataTable

    dtDescripcion.Rows.Clear()

    Call Me.ser.Abrir(sqlc)
    sql = ""
    ' Returns one row per range of the branch, each repeating the same branch description. An
    ' empty table means the branch has no range rows for the company.
    sql = "SELECT ISNULL(RA.CODSUCURSAL,0) AS CODSUCURSAL, RTRIM(S.DESSUCURSAL) AS DESSUCURSAL," _
            & " RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL FROM SUCURSAL S INNER JOIN RANGOSACTIVOS RA ON S.CODSUCURSAL=RA.CODSUCURSAL " _
            & " WHERE RA.CODEMPRESA = " & Codigo_De_Empresa & "  AND RA.CODSUCURSAL = " & codSucursal & ""


    Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtDescripcion)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtDescripcion
    End Function


    ''' <summary>
    ''' Builds the range grid for one branch, one row per RANGOSACTIVOS row joined to its voucher
    ''' type. Text columns come back trimmed, and NULL text comes back as ''. RANGO1, RANGO2,
    ''' ULTIMO, IP and CODRANGO pass through unchanged, so they can be NULL.
    ''' </summary>
    Public Function PANTALLA_RANGOS(ByVal codSucursal As Long, ByVal Codigo_De_Empresa As Long) As DataTable

        dtDescripcion.Rows.Clear()

        Call Me.ser.Abrir(sqlc)
        sql = ""
        ' Style 103 gives dd/mm/yyyy, which fills exactly VARCHAR(10). ACTIVO 1 shows 'SI'; any
        ' other value, NULL included, shows 'NO'. Each scalar subquery must return at most one
        ' row, or the query fails with an error. There is no ORDER BY, so row
        ' order is unspecified. The inner join omits ranges whose CODCOMPROBANTE has no
        ' TIPOCOMPROBANTE row.
        sql = "SELECT ISNULL(RA.CODCOMPROBANTE,0) AS CODCOMPROBANTE, RTRIM(T.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO," _
              & " RTRIM(T.DESCOMPROBANTE) AS DESCOMPROBANTE, ISNULL(RTRIM(RA.IMPRESORA),'') AS IMPRESORA, RA.RANGO1, RA.RANGO2, RA.ULTIMO," _
              & " (SELECT DESSUCURSAL FROM SUCURSAL WHERE CODSUCURSAL = RA.CODSUCURSAL) AS DESCSUCURSAL,RA.CODSUCURSAL,(SELECT NUMSUCURSAL FROM SUCURSAL WHERE CODSUCURSAL = RA.CODSUCURSAL) AS NUMSUCURSAL, RA.IP," _
              & " ISNULL(RTRIM(RA.PUNTOEXPEDICION),'') AS PUNTOEXPEDICION , ISNULL(RTRIM(RA.NroTimbrado),'') AS NROTIMBRADO , ISNULL(CONVERT(VARCHAR(10), RA.FechaValidez, 103),'')" _
              & " AS FECHAVALIDEZ, CASE RA.ACTIVO WHEN 1 THEN 'SI' ELSE 'NO'" _
              & " END AS ACTIVO,RA.CODRANGO" _
              & " FROM RANGOSACTIVOS RA INNER JOIN TIPOCOMPROBANTE T ON RA.CODCOMPROBANTE = T.CODCOMPROBANTE" _
              & " WHERE RA.CODEMPRESA = " & Codigo_De_Empresa & "" _
              & " AND RA.CODSUCURSAL = " & codSucursal & ""

        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtDescripcion)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtDescripcion
    End Function



    Public Function DsRecorrerDescripcionRANGOSACTIVOS_BUSCAR(ByVal codRango As Long, ByVal Codigo_De_Empresa As Long) As DataTable

        dtDescripcion.Rows.Clear()

        Call Me.ser.Abrir(sqlc)
        sql = ""
        ' Same shape as DsRecorrerDescripcionRANGOSACTIVOS, but it filters on CODRANGO instead of
        ' the branch. The branch is therefore found from the range code.
        sql = "SELECT ISNULL(RA.CODSUCURSAL,0) AS CODSUCURSAL, RTRIM(S.DESSUCURSAL) AS DESSUCURSAL," _
                & " RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL FROM SUCURSAL S INNER JOIN RANGOSACTIVOS RA ON S.CODSUCURSAL=RA.CODSUCURSAL " _
                & " WHERE RA.CODEMPRESA = " & Codigo_De_Empresa & "  AND RA.CODRANGO = " & codRango & ""


        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtDescripcion)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtDescripcion
    End Function



    Public Function DsRecorrerDescripcionPROVEEDORTIMBRADO(ByVal codProveedor As Long, ByVal Codigo_De_Empresa As Long) As DataTable

        dtDescripcion.Rows.Clear()

        Call Me.ser.Abrir(sqlc)
        sql = ""
        ' NOMBRE and APELLIDO are joined with no separator, and RTRIM trims only the end of the
        ' joined text. Padding left on NOMBRE stays in the middle. Under SQL Server's default null
        ' concatenation, a NULL in either column makes the whole value NULL.
        sql = "SELECT ISNULL(PT.CODPROVEEDOR,0) AS CODPROVEEDOR, RTRIM(P.NOMBRE + P.APELLIDO) AS APELLIDO," _
                & " RTRIM(P.NUMPROVEEDOR) AS NUMPROVEEDOR FROM PROVEEDOR P INNER JOIN PROVEEDORTIMBRADO PT ON P.CODPROVEEDOR=PT.CODPROVEEDOR " _
                & " WHERE PT.CODEMPRESA = " & Codigo_De_Empresa & "  AND PT.CODPROVEEDOR = " & codProveedor & ""


        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtDescripcion)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtDescripcion
    End Function


    Public Function DsRecorrerCodigoPROVEEDORTIMBRADO(ByVal Codigo_De_Empresa As Long) As DataTable

        dtCodigo.Rows.Clear()

        Call Me.ser.Abrir(sqlc)
        sql = ""

        ' Reads PROVEEDOR, so every provider of the company is listed, with or without stamp rows.
        sql = "SELECT CODPROVEEDOR FROM PROVEEDOR WHERE CODEMPRESA = " & Codigo_De_Empresa & " ORDER BY CODPROVEEDOR"

        Try
            cmd.CommandText = sql
            cmd.Connection = sqlc
            da = New SqlDataAdapter(cmd)
            da.Fill(dtCodigo)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtCodigo
    End Function

    Public Function recorrer_PROVEEDORTIMBRADO(ByVal Codigo_De_Empresa As Long) As DataTable

        dtCodigo.Rows.Clear()

        Call Me.ser.Abrir(sqlc)
        sql = ""

        ' The commented-out condition refers to RANGOSACTIVOS and has no effect. A provider
        ' appears once per PROVEEDORTIMBRADO row, so providers with several stamps repeat.
        sql = "SELECT CODPROVEEDOR FROM PROVEEDORTIMBRADO WHERE /*CODRANGO= (SELECT MIN(CODRANGO) FROM RANGOSACTIVOS)AND*/" _
                & " CODEMPRESA = " & Codigo_De_Empresa _
                & " ORDER BY CODPROVEEDOR"


        Try
            cmd.CommandText = sql
            cmd.Connection = sqlc
            da = New SqlDataAdapter(cmd)
            da.Fill(dtCodigo)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtCodigo
    End Function

    Public Function DsRecorrerDescripcionPROVEEDORTIMBRADO_BUSCAR(ByVal codProveedor As Long, ByVal Codigo_De_Empresa As Long) As DataTable

        dtDescripcion.Rows.Clear()

        Call Me.ser.Abrir(sqlc)
        sql = ""
        ' Unlike DsRecorrerDescripcionPROVEEDORTIMBRADO, the APELLIDO column here holds only the
        ' trimmed APELLIDO, without NOMBRE.
        sql = "SELECT ISNULL(PT.CODPROVEEDOR,0) AS CODPROVEEDOR, RTRIM(P.APELLIDO) AS APELLIDO," _
                & " RTRIM(P.NUMPROVEEDOR) AS NUMPROVEEDOR FROM PROVEEDOR P INNER JOIN PROVEEDORTIMBRADO PT ON P.CODPROVEEDOR=PT.CODPROVEEDOR " _
                & " WHERE PT.CODEMPRESA = " & Codigo_De_Empresa & "  AND PT.CODPROVEEDOR = " & codProveedor & ""


        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtDescripcion)
        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtDescripcion
    End Function


End Class
