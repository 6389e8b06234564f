' Reads and writes sales-receivable data in SQL Server. It lists the sales that have installment
' rows and loads one sale's header with its related descriptions. It also reads per-company sales
' settings, compares a sale's outstanding installment balance with a total, lists installments,
' and stores and reads per-rate tax rows in MAGICIVA. Every public method gets its connection from
' ser.Abrir and relies on that connection already being open. The methods share the class fields
' cnn, da, ds, sql, cmd and dr, so each call overwrites what the previous one left there, and two
' calls running at once on one instance would interfere.
Imports System.Data.SqlClient
Imports System.Management


Public Class DebitosCliente

    Dim sql As String
    Dim cmd As SqlCommand
    Dim dr As SqlDataReader
    Dim da As SqlDataAdapter
    Dim cnn As SqlConnection
    ''' <summary>
    ''' Source of connections. BuscarConfiguracion and ComparaSaldo replace it with a fresh instance
    ''' before opening, while the other methods reuse the one created here.
    ''' </summary>
    Dim ser As New BD.ABD
    Dim max As New Funcion.Funcion
    Dim sentFuncion As New Funcion.Funcion
    Dim auditoria As New SentAuditoria.Auditoria
    Dim sentFuncion2 As New Funcion.Cadenas

    Dim codA As Long
    Dim costo_promedio As Decimal

    Dim ds As DataSet
    Dim myTrans As SqlTransaction
    Dim strFecha As String
    Dim formato As New System.Globalization.CultureInfo("es-PY", True)
    Private fecha, b As Date


    ''' <summary>
    ''' Runs a WMI query over the IP-enabled network adapters and returns the MacAddress of the
    ''' first one that has it set, in WMI enumeration order. It returns an empty string when no
    ''' adapter qualifies. Each ManagementObject is disposed as the loop leaves it, and the searcher
    ''' and collection are disposed on every exit, including the early Return.
    ''' </summary>
    Private Shared Function GetMacAddress() As String
        Const sSelect As String = "SELECT * FROM Win32_NetworkAdapterConfiguration where IPEnabled = true"
        Using searcher As New ManagementObjectSearcher(sSelect), moc As ManagementObjectCollection = searcher.Get()
            For Each mo As ManagementObject In moc
                Using mo
                    Dim sMac As String = CStr(mo("MacAddress"))
                    ' Adapters whose MacAddress property is null are skipped, and the loop moves
                    ' on to the next adapter.
                    If sMac IsNot Nothing Then
                        Return sMac
                    End If
                End Using
            Next
        End Using

        Return ""
    End Function

    ''' <summary>
    ''' Returns the distinct sale codes that have at least one FACTURACOBRAR row. The inner join to
    ''' VENTAS keeps only sales of the given company. The result is a DataSet with a single table
    ''' and one CODVENTA column, which is empty when nothing matches.
    ''' </summary>
    Public Function DsRecorrerCodigo(ByVal codigo_empresa As Long) As DataSet

        cnn = New SqlConnection

        cnn = ser.Abrir

        da = New SqlDataAdapter

        sql = ""

        sql = "SELECT DISTINCT FC.CODVENTA FROM FACTURACOBRAR FC INNER JOIN VENTAS V ON FC.CODVENTA = V.CODVENTA WHERE (V.CODEMPRESA = " & codigo_empresa & ")"

        da = New SqlDataAdapter(sql, cnn)

        ds = New DataSet

        ' Fill leaves open a connection that was already open when it was called, so it is
        ' closed here, also when Fill throws.
        Try
            da.Fill(ds)
        Finally
            cnn.Close()
        End Try

        Return ds

    End Function


    ''' <summary>
    ''' Loads one sale of one company together with the trimmed numbers and descriptions of its
    ''' client, currency, branch, voucher type and seller. These are joined through WHERE
    ''' conditions, so if any of the related rows is missing the sale yields no row at all. The
    ''' client name is built as "apellido, nombre". FECHAVENTA is returned as dd/mm/yyyy text
    ''' (CONVERT style 103) rather than as a date.
    ''' </summary>
    Public Function DsRecorrerDescripcion(ByVal codigo_de_busqueda As Long, ByVal codigo_empresa As Long) As DataSet

        cnn = New SqlConnection

        cnn = ser.Abrir

        da = New SqlDataAdapter

        sql = ""

        sql = "select v.codventa, v.codcliente, v.codmoneda, v.codcomprobante, v.codsucursal, convert(varchar(10),v.fechaventa,103)as FECHAVENTA, v.totalexenta, v.totalgravada, v.totaliva, v.totaldescuento, v.cotizacion1, v.cotizacion2, v.numventa, v.fecgra, v.codvendedor, rtrim(vd.numvendedor) as numvendedor, rtrim(vd.desvendedor) as desvendedor, rtrim(c.numcliente) as numcliente, (rtrim(c.apellido)+', ' + rtrim(c.nombre)) as nombrecliente, rtrim(m.nummoneda) as nummoneda, rtrim(m.desmoneda) as desmoneda, rtrim(s.numsucursal) as numsucursal, rtrim(s.dessucursal) as dessucursal, rtrim(tc.numtipocompro) as numtipocompro, rtrim(tc.descomprobante) as descomprobante, V.ESTADO from ventas v, clientes c, moneda m, sucursal s, tipocomprobante tc, vendedor vd where(v.codventa = " & codigo_de_busqueda & " And v.codempresa = " & codigo_empresa & " And v.CODCLIENTE = c.CODCLIENTE) and v.codmoneda = m.codmoneda and v.codcomprobante = tc.codcomprobante and v.codsucursal = s.codsucursal and v.codvendedor = vd.codvendedor "

        da = New SqlDataAdapter(sql, cnn)

        ds = New DataSet

        Try
            da.Fill(ds)
        Finally
            cnn.Close()
        End Try

        Return ds

    End Function

    ''' <summary>
    ''' Returns an open reader over the company's VENTASCONFIG row, positioned before the first row,
    ''' so the caller must call Read. Because of CommandBehavior.CloseConnection, closing the reader
    ''' also closes the connection, and the caller is responsible for doing so. ISNULL turns missing
    ''' settings into 0.
    ''' </summary>
    Public Function BuscarConfiguracion(ByVal Codigo_Empresa As Long) As SqlDataReader

        Dim estado As SqlDataReader = Nothing

        ser = New BD.ABD

        cnn = ser.Abrir

        sql = ""

        sql = "SELECT V.CODCONFIG, V.CODEMPRESA, isnull(V.VENCIMIENTOFACTURA, 0) as VENCIMIENTOFACTURA, " & _
                " isnull(V.PORCIENTODESCUENTO, 0) as PORCIENTODESCUENTO, " & _
                 " isnull(V.CONTROLLIMITE, 0) as CONTROLLIMITE, " & _
                " isnull(V.MODIFICAPRECIO, 0) as MODIFICAPRECIO, " & _
                " isnull(V.STOCKNEGATIVO, 0) as STOCKNEGATIVO " & _
                " FROM VENTASCONFIG V WHERE V.CODEMPRESA = " & Codigo_Empresa & ""

        Try

            cmd = New SqlCommand(sql, cnn)

            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)

            estado = dr

        Catch

            cnn.Close()

        End Try

        Return estado

    End Function

    ''' <summary>
    ''' Generic lookup for any table that has CODEMPRESA and ORDEN columns. It returns the rows of
    ''' the given company whose ORDEN is 1. The number and description columns are trimmed and
    ''' aliased back to their own names, so the caller reads them by the names it passed in.
    ''' Example: ("CODMONEDA","NUMMONEDA","DESMONEDA","MONEDA",1) selects CODMONEDA,
    ''' rtrim(NUMMONEDA) as NUMMONEDA, rtrim(DESMONEDA) as DESMONEDA from MONEDA where CODEMPRESA =
    ''' 1 and ORDEN = 1.
    ''' </summary>
    Public Function OrdenPrioridad(ByVal campo_Cod As String, ByVal campo_Num As String, ByVal campo_Des As String, ByVal nombre_tabla As String, ByVal valor_empresa As Long) As DataSet

        cnn = New SqlConnection

        cnn = ser.Abrir

        da = New SqlDataAdapter

        sql = ""

        sql = "SELECT  " & campo_Cod & " , rtrim(" & campo_Num & ") as " & campo_Num & " , rtrim(" & campo_Des & ") as  " & campo_Des & "  FROM " & nombre_tabla & "" & _
                "  WHERE CODEMPRESA = " & valor_empresa & "" & _
                "  AND ORDEN = 1"

        da = New SqlDataAdapter(sql, cnn)

        ds = New DataSet

        Try
            da.Fill(ds)
        Finally
            cnn.Close()
        End Try

        Return ds

    End Function

    ''' <summary>
    ''' Sums SALDOCUOTA over the sale's installment rows and returns True only when the sum equals
    ''' factotal exactly. Example: two installments with 50000 outstanding each, against a factotal
    ''' of 100000, give True, while a factotal of 99999.5 gives False.
    ''' </summary>
    Public Function ComparaSaldo(ByVal codventa As Long, ByVal factotal As Decimal, ByVal codempresa As Long) As Boolean

        Dim saldo As Decimal

        ser = New BD.ABD

        cnn = ser.Abrir

        sql = ""

        sql = "SELECT SUM(SALDOCUOTA)AS SALDO FROM FACTURACOBRAR WHERE CODEMPRESA = " & codempresa & " AND CODVENTA = " & codventa & ""

        Try

            cmd = New SqlCommand(sql, cnn)

            dr = cmd.ExecuteReader

            dr.Read()

            ' When the sale has no installment rows, SUM returns NULL. CDec then throws on DBNull,
            ' so the Catch shows the error and the method returns False.
            saldo = CDec(dr.Item("SALDO"))

            If saldo = factotal Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception

            MsgBox(ex.ToString)

            Return False

        Finally
            ' Finally runs after either Return, so the reader and the connection are closed on
            ' both the success path and the error path.
            If dr IsNot Nothing Then dr.Close()
            cnn.Close()

        End Try

    End Function

    ''' <summary>
    ''' Inserts one MAGICIVA row for each row of detalleMIVA, linking the rate in its Codigo column
    ''' to whichever of the three codes is non-empty. If several codes are given, the last matching
    ''' If wins: Codigo_Ventas over Codigo_ConVentas over Codigo_ConCompras. If all three are empty,
    ''' sql stays empty, ExecuteNonQuery throws, and the method returns False. Statements run
    ''' through the cmd argument, so the caller must already have set its Connection and
    ''' Transaction. Rows inserted before a failure stay in the caller's transaction, and the False
    ''' result lets the caller decide whether to roll back.
    ''' </summary>
    Private Function InsertardetalleMIVA(ByVal detalleMIVA As DataTable, ByVal myTrans As SqlTransaction, ByVal cnn As SqlConnection, ByVal cmd As SqlCommand, Optional ByVal Codigo_ConCompras As String = "", Optional ByVal Codigo_ConVentas As String = "", Optional ByVal Codigo_Ventas As String = "") As Boolean

        Dim cont As Integer
        Dim importe As String
        Dim impuesto As String
        Try
            For cont = 0 To detalleMIVA.Rows.Count - 1
                ' The Importe and Impuesto text must use a point for thousands and a comma for
                ' decimals. Removing the points and then turning the comma into a point yields
                ' server-readable text, for example "1.234.567,50" becomes "1234567.50". The value
                ' is sent as a string parameter.
                importe = CStr(detalleMIVA.Rows(cont).Item("Importe"))
                importe = importe.Replace(".", "")
                importe = importe.Replace(",", ".")
                impuesto = CStr(detalleMIVA.Rows(cont).Item("Impuesto"))
                impuesto = impuesto.Replace(".", "")
                impuesto = impuesto.Replace(",", ".")
                sql = ""
                If Codigo_ConCompras <> "" Then
                    sql = "INSERT INTO MAGICIVA (codiva, importe, impuesto, codconcompra) " & _
                        "VALUES (  " & _
                "@codiva, " & _
                "@importe, " & _
                "@impuesto, " & _
                "@codconcompra)"
                End If
                If Codigo_ConVentas <> "" Then
                    sql = "INSERT INTO MAGICIVA ( codiva, importe, impuesto, codconventas) " & _
                        "VALUES (  " & _
                "@codiva, " & _
                "@importe, " & _
                "@impuesto, " & _
                "@codconventas)"
                End If
                If Codigo_Ventas <> "" Then
                    sql = "INSERT INTO MAGICIVA ( codiva, importe, impuesto, codventa) " & _
                        "VALUES (  " & _
                "@codiva, " & _
                "@importe, " & _
                "@impuesto, " & _
                "@codventa)"
                End If
                cmd.CommandText = sql
                ' The same cmd is reused for every row, so the previous row's parameters are
                ' cleared first. All three link parameters are always added, but the statement
                ' references only one of them.
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@codiva", detalleMIVA.Rows(cont).Item("Codigo"))
                cmd.Parameters.AddWithValue("@importe", importe)
                cmd.Parameters.AddWithValue("@impuesto", impuesto)
                cmd.Parameters.AddWithValue("@codconcompra", Codigo_ConCompras)
                cmd.Parameters.AddWithValue("@codconventas", Codigo_ConVentas)
                cmd.Parameters.AddWithValue("@codventa", Codigo_Ventas)
                cmd.ExecuteNonQuery()

            Next
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False

        End Try
        Return True
    End Function


    ''' <summary>
    ''' Reads the MAGICIVA rows for one link code, joined to IVA for the rate data. Scalar
    ''' subqueries fetch the code, number, description, subaccount and subaccount description of the
    ''' debit account (the D-suffixed columns) and of the credit account (the H-suffixed columns).
    ''' Each of these comes back null when no PLANCUENTAS row matches. The precedence among the
    ''' three codes is the same as in InsertardetalleMIVA, since each later If overwrites sql.
    ''' </summary>
    Public Function DsRecorrerDescripcionMIVA(Optional ByVal Codigo_ConCompras As String = "", Optional ByVal Codigo_ConVentas As String = "", Optional ByVal Codigo_Ventas As String = "") As DataSet

        cnn = New SqlConnection

        cnn = ser.Abrir

        da = New SqlDataAdapter

        sql = ""

        If Codigo_ConCompras <> "" Then

            sql = " SELECT MagicIVA.codmagiciva, MagicIVA.codiva, RTRIM(IVA.NUMIVA) AS NUMIVA, RTRIM(IVA.DESIVA) AS DESIVA, IVA.PORCENTAJEIVA, IVA.COHEFICIENTE, " & _
                    "  IVA.CUENTADEBE, " & _
                    " " & _
                    " (SELECT PLANCUENTAS.CODPLANCUENTA FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTADEBE) AS CODPLANCUENTAD, " & _
                    " (SELECT PLANCUENTAS.NUMPLANCUENTA FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTADEBE) AS NUMPLANCUENTAD, " & _
                    " (SELECT PLANCUENTAS.DESPLANCUENTA FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTADEBE) AS DESPLANCUENTAD," & _
                    " " & _
               " (SELECT PLANCUENTAS.SUBCUENTA     FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTADEBE) AS SUBCUENTAD," & _
               " (SELECT PLANCUENTAS.DESSUBCUENTA  FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTADEBE) AS DESSUBCUENTAD," & _
                    " " & _
                    " IVA.CUENTAHABER, " & _
                    "  " & _
                    " (SELECT PLANCUENTAS.CODPLANCUENTA FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTAHABER) AS CODPLANCUENTAH, " & _
                    " (SELECT PLANCUENTAS.NUMPLANCUENTA FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTAHABER) AS NUMPLANCUENTAH, " & _
                    " (SELECT PLANCUENTAS.DESPLANCUENTA FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTAHABER) AS DESPLANCUENTAH," & _
                    " " & _
               " (SELECT PLANCUENTAS.SUBCUENTA     FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTAHABER) AS SUBCUENTAH," & _
               " (SELECT PLANCUENTAS.DESSUBCUENTA  FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTAHABER) AS DESSUBCUENTAH," & _
                    " " & _
                    " MagicIVA.importe,  " & _
                    " MagicIVA.codconcompra, MagicIVA.codconventas, MagicIVA.IMPUESTO " & _
                    " FROM MagicIVA, IVA " & _
                    " WHERE MagicIVA.codiva = IVA.CODIVA AND" & _
                    " MagicIVA.CODCONCOMPRA = @codconcompra "


        End If

        If Codigo_ConVentas <> "" Then

            sql = " SELECT MagicIVA.codmagiciva, MagicIVA.codiva, RTRIM(IVA.NUMIVA) AS NUMIVA, RTRIM(IVA.DESIVA) AS DESIVA, IVA.PORCENTAJEIVA, IVA.COHEFICIENTE, " & _
           "  IVA.CUENTADEBE, " & _
           " " & _
           " (SELECT PLANCUENTAS.CODPLANCUENTA FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTADEBE) AS CODPLANCUENTAD, " & _
           " (SELECT PLANCUENTAS.NUMPLANCUENTA FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTADEBE) AS NUMPLANCUENTAD, " & _
           " (SELECT PLANCUENTAS.DESPLANCUENTA FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTADEBE) AS DESPLANCUENTAD," & _
           " " & _
           " (SELECT PLANCUENTAS.SUBCUENTA     FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTADEBE) AS SUBCUENTAD," & _
           " (SELECT PLANCUENTAS.DESSUBCUENTA  FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTADEBE) AS DESSUBCUENTAD," & _
           " " & _
           " IVA.CUENTAHABER, " & _
           "  " & _
           " (SELECT PLANCUENTAS.CODPLANCUENTA FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTAHABER) AS CODPLANCUENTAH, " & _
           " (SELECT PLANCUENTAS.NUMPLANCUENTA FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTAHABER) AS NUMPLANCUENTAH, " & _
           " (SELECT PLANCUENTAS.DESPLANCUENTA FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTAHABER) AS DESPLANCUENTAH," & _
           " " & _
           " (SELECT PLANCUENTAS.SUBCUENTA     FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTAHABER) AS SUBCUENTAH," & _
           " (SELECT PLANCUENTAS.DESSUBCUENTA  FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTAHABER) AS DESSUBCUENTAH," & _
           " " & _
                " MagicIVA.importe,  " & _
                " MagicIVA.codconcompra, MagicIVA.codconventas, MagicIVA.IMPUESTO " & _
                " FROM MagicIVA, IVA " & _
                " WHERE MagicIVA.codiva = IVA.CODIVA AND" & _
                " MagicIVA.CODCONVENTAS = @codconventas "

        End If

        ' Unlike the other two branches, this one also returns MagicIVA.codcompra, so the column
        ' set of the result depends on which code was given.
        If Codigo_Ventas <> "" Then

            sql = " SELECT MagicIVA.codmagiciva, MagicIVA.codiva, RTRIM(IVA.NUMIVA) AS NUMIVA, RTRIM(IVA.DESIVA) AS DESIVA, IVA.PORCENTAJEIVA, IVA.COHEFICIENTE, " & _
                  "  IVA.CUENTADEBE, " & _
                  " " & _
                  " (SELECT PLANCUENTAS.CODPLANCUENTA FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTADEBE) AS CODPLANCUENTAD, " & _
                  " (SELECT PLANCUENTAS.NUMPLANCUENTA FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTADEBE) AS NUMPLANCUENTAD, " & _
                  " (SELECT PLANCUENTAS.DESPLANCUENTA FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTADEBE) AS DESPLANCUENTAD," & _
                  " " & _
                  " (SELECT PLANCUENTAS.SUBCUENTA     FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTADEBE) AS SUBCUENTAD," & _
                  " (SELECT PLANCUENTAS.DESSUBCUENTA  FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTADEBE) AS DESSUBCUENTAD," & _
                  " " & _
                  " IVA.CUENTAHABER, " & _
                  "  " & _
                  " (SELECT PLANCUENTAS.CODPLANCUENTA FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTAHABER) AS CODPLANCUENTAH, " & _
                  " (SELECT PLANCUENTAS.NUMPLANCUENTA FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTAHABER) AS NUMPLANCUENTAH, " & _
                  " (SELECT PLANCUENTAS.DESPLANCUENTA FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTAHABER) AS DESPLANCUENTAH," & _
                  " " & _
                  " (SELECT PLANCUENTAS.SUBCUENTA     FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTAHABER) AS SUBCUENTAH," & _
                  " (SELECT PLANCUENTAS.DESSUBCUENTA  FROM PLANCUENTAS WHERE PLANCUENTAS.CODPLANCUENTA = IVA.CUENTAHABER) AS DESSUBCUENTAH," & _
                  " " & _
                       " MagicIVA.importe,  " & _
                       " MagicIVA.codconcompra, MagicIVA.codconventas, MagicIVA.codcompra, MagicIVA.IMPUESTO " & _
                       " FROM MagicIVA, IVA " & _
                       " WHERE MagicIVA.codiva = IVA.CODIVA AND" & _
                       " MagicIVA.CODVENTA = @codventa "

        End If


        ' If all three codes are empty, sql is empty and Fill throws, but the Finally below still
        ' closes the connection. Every parameter is added whatever branch ran, and only the one
        ' named in the chosen statement is used.
        da = New SqlDataAdapter(sql, cnn)
        da.SelectCommand.Parameters.AddWithValue("@codconcompra", Codigo_ConCompras)
        da.SelectCommand.Parameters.AddWithValue("@codconventas", Codigo_ConVentas)
        da.SelectCommand.Parameters.AddWithValue("@codventa", Codigo_Ventas)

        ds = New DataSet

        Try
            da.Fill(ds)
        Finally
            cnn.Close()
        End Try

        Return ds

    End Function

    ''' <summary>
    ''' Returns a DataTable named COBRANZA with the installments of one sale, with columns renamed
    ''' to CUOTA, IMPORTE and VENCIMIENTO. There is no company filter and no ORDER BY, so the rows
    ''' come back in whatever order the server produces. An unknown sale code gives a table with
    ''' columns but no rows.
    ''' </summary>
    Public Function DsRecorrerCuotas(ByVal codigo_venta As Long) As DataTable

        Dim dt As New DataTable("COBRANZA")

        cnn = New SqlConnection

        cnn = ser.Abrir

        da = New SqlDataAdapter

        sql = ""

        sql = "SELECT F.CODVENTA, F.CODNUMEROCUOTA AS CUOTA, F.IMPORTECUOTA AS IMPORTE," & _
                " F.FECHAVCTO AS VENCIMIENTO, F.FECGRA" & _
                " FROM FACTURACOBRAR F" & _
                " WHERE F.CODVENTA = " & codigo_venta & " "

        Try

            da = New SqlDataAdapter(sql, cnn)
            ' Filling a DataTable directly, instead of a DataSet, creates the columns from the
            ' query result inside the named table.
            da.Fill(dt)
        Finally
            cnn.Close()
        End Try

        Return dt

    End Function


End Class
