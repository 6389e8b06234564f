''' <summary>
''' Runs DebitosCliente as a program does: BD.ABD opens the database that App.config names, the
''' SQL Server stand-in, on rows that the shared constructor writes once.
''' </summary>
Public Class DebitosClienteTests

    ''' <summary>
    ''' Runs once, before the first test of this class builds an instance, so every test reads the
    ''' same rows; deleting before inserting keeps rows from an earlier run from doubling the counts
    ''' and sums asserted below.
    ''' </summary>
    Shared Sub New()

        Using cnn = New BD.ABD().Abrir(), cmd As New SqlCommand(
            "DELETE FROM VENTAS; DELETE FROM FACTURACOBRAR; DELETE FROM CLIENTES; DELETE FROM MONEDA; DELETE FROM SUCURSAL;" &
            "DELETE FROM TIPOCOMPROBANTE; DELETE FROM VENDEDOR; DELETE FROM VENTASCONFIG; DELETE FROM PLANCUENTAS; DELETE FROM IVA; DELETE FROM MAGICIVA;" &
            "INSERT INTO CLIENTES VALUES (3, 'C3', 'Benítez', 'Ana');" &
            "INSERT INTO MONEDA VALUES (1, 'GS', 'Guaraníes', 1, 1); INSERT INTO MONEDA VALUES (2, 'USD', 'Dólares', 1, 2); INSERT INTO MONEDA VALUES (3, 'BRL', 'Reales', 2, 1);" &
            "INSERT INTO SUCURSAL VALUES (1, 'S1', 'Central', 1, 1); INSERT INTO TIPOCOMPROBANTE VALUES (1, 'FC', 'Factura crédito', 1, 1);" &
            "INSERT INTO VENDEDOR VALUES (1, 'V1', 'Pérez', 1, 1);" &
            "INSERT INTO VENTAS VALUES (7, 1, 3, 1, 1, 1, 1, '20261205', 0, 90909.10, 9090.90, 0, 1, 1, '001-001-0000007', '20261205 10:30', 1);" &
            "INSERT INTO VENTAS VALUES (8, 1, 3, 1, 1, 1, 99, '20261206', 0, 100, 10, 0, 1, 1, '001-001-0000008', '20261206', 1);" &
            "INSERT INTO VENTAS VALUES (9, 2, 3, 1, 1, 1, 1, '20261207', 0, 100, 10, 0, 1, 1, '001-001-0000009', '20261207', 1);" &
            "INSERT INTO VENTAS VALUES (10, 1, 3, 1, 1, 1, 1, '20261208', 100, 0, 0, 0, 1, 1, '001-001-0000010', '20261208', 1);" &
            "INSERT INTO FACTURACOBRAR VALUES (7, 1, 1, 60000.00, 60000.00, '20270105', '20261205');" &
            "INSERT INTO FACTURACOBRAR VALUES (7, 2, 1, 40000.00, 40000.00, '20270205', '20261205');" &
            "INSERT INTO FACTURACOBRAR VALUES (8, 1, 1, 110, 110, '20270106', '20261206'); INSERT INTO FACTURACOBRAR VALUES (9, 1, 2, 110, 110, '20270107', '20261207');" &
            "INSERT INTO VENTASCONFIG VALUES (1, 1, 30, NULL, 1, NULL, 0);" &
            "INSERT INTO PLANCUENTAS VALUES (20, '2.1.1', 'IVA débito fiscal', '2.1.1.1', 'IVA 10%'); INSERT INTO PLANCUENTAS VALUES (21, '1.1.5', 'IVA crédito fiscal', '1.1.5.1', 'IVA 10%');" &
            "INSERT INTO IVA VALUES (1, '10', 'IVA 10%', 10, 11, 20, 21);" &
            "INSERT INTO MAGICIVA VALUES (1, 1, 550, 50, 4, NULL, NULL, NULL); INSERT INTO MAGICIVA VALUES (2, 1, 1100, 100, NULL, 5, NULL, NULL);" &
            "INSERT INTO MAGICIVA VALUES (3, 1, 100000, 9090.91, NULL, NULL, 7, 12)", cnn)
            ' If any statement fails, the SqlException escapes the shared constructor, and every
            ' test then fails with a TypeInitializationException.
            cmd.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' xUnit builds a new instance for each test, so no test sees another's DebitosCliente.
    ''' </summary>
    Private ReadOnly debitos As New DebitosCliente

    <Fact>
    Public Sub DsRecorrerCodigoListsEachSaleWithInstallmentsOfTheCompanyOnce()

        ' Sale 7 has two FACTURACOBRAR rows, sale 9 has 2 where the others have 1 in the second
        ' VENTAS column, and sale 10 has no installments.
        Dim ventas = debitos.DsRecorrerCodigo(1).Tables(0).Rows.Cast(Of DataRow).Select(Function(f) f("CODVENTA"))

        ' Boxed Object equality also compares types, so the codes must come back as Int64. OrderBy
        ' removes any dependence on row order.
        Assert.Equal(New Object() {7L, 8L}, ventas.OrderBy(Function(v) v))

    End Sub

    <Fact>
    Public Sub DsRecorrerDescripcionJoinsTheSaleWithItsLookups()

        Dim venta = debitos.DsRecorrerDescripcion(7, 1).Tables(0).Rows.Cast(Of DataRow).Single()

        ' Built from the seeded '20261205' as day/month/year.
        Assert.Equal("05/12/2026", venta("FECHAVENTA"))
        Assert.Equal("Benítez, Ana", venta("nombrecliente"))
        Assert.Equal("V1", venta("numvendedor"))
        Assert.Equal("Pérez", venta("desvendedor"))
        Assert.Equal("Guaraníes", venta("desmoneda"))
        Assert.Equal("Factura crédito", venta("descomprobante"))
        ' Decimal equality ignores scale, so 90909.10 matches 90909.1, but Of Object still
        ' requires a Decimal.
        Assert.Equal(Of Object)(90909.1D, venta("totalgravada"))
        Assert.Equal(#12/5/2026 10:30:00 AM#, venta("fecgra"))

    End Sub

    <Fact>
    Public Sub DsRecorrerDescripcionGivesNoRowWhenTheSellerIsMissing()

        ' Sale 8 was seeded with 99 where sale 7 has 1, and only vendedor 1 exists.
        Assert.Empty(debitos.DsRecorrerDescripcion(8, 1).Tables(0).Rows)

    End Sub

    <Fact>
    Public Sub BuscarConfiguracionReturnsAnOpenReaderWithUnsetSettingsAsZero()

        ' The method hands back a reader that is still open; Using closes it.
        Using dr = debitos.BuscarConfiguracion(1)
            Assert.True(dr.Read())
            Assert.Equal(30, dr("VENCIMIENTOFACTURA"))
            ' Seeded as NULL, so the method must turn it into a Decimal zero.
            Assert.Equal(Of Object)(0D, dr("PORCIENTODESCUENTO"))
            Assert.Equal(1, dr("CONTROLLIMITE"))
            ' MODIFICAPRECIO was seeded NULL and STOCKNEGATIVO 0; both must read as 0.
            Assert.Equal(0, dr("MODIFICAPRECIO"))
            Assert.Equal(0, dr("STOCKNEGATIVO"))
        End Using

    End Sub

    <Fact>
    Public Sub OrdenPrioridadReturnsTheCompanysFirstRowTrimmed()

        Dim moneda = debitos.OrdenPrioridad("CODMONEDA", "NUMMONEDA", "DESMONEDA", "MONEDA", 1).Tables(0).Rows.Cast(Of DataRow).Single()

        ' MONEDA rows 1 and 2 both carry 1 in the fourth column; only code 1 is expected.
        Assert.Equal(New Object() {1, "GS", "Guaraníes"}, moneda.ItemArray)

    End Sub

    <Fact>
    Public Sub OrdenPrioridadOnAMissingTableRaisesSqlException()

        Assert.Throws(Of SqlException)(Sub() debitos.OrdenPrioridad("CODX", "NUMX", "DESX", "NOEXISTE", 1))

    End Sub

    <Fact>
    Public Sub ComparaSaldoIsTrueOnlyForTheExactSumOfBalances()

        ' Sale 7's installments sum to 60000 + 40000 = 100000, and one cent less must fail.
        Assert.True(debitos.ComparaSaldo(7, 100000D, 1))
        Assert.False(debitos.ComparaSaldo(7, 99999.99D, 1))

    End Sub

    <Fact>
    Public Sub DsRecorrerDescripcionMIVAReturnsTheSalesVatLinesWithTheirAccounts()

        ' MAGICIVA row 3 has 7 in its seventh column and 12 in its eighth.
        Dim linea = debitos.DsRecorrerDescripcionMIVA("", "", "7").Tables(0).Rows.Cast(Of DataRow).Single()

        Assert.Equal(3, linea("codmagiciva"))
        Assert.Equal(12, linea("codcompra"))
        Assert.Equal(Of Object)(10D, linea("PORCENTAJEIVA"))
        ' The accounts come from PLANCUENTAS 20 and 21, the ones IVA 1 names. Trim allows for
        ' padding.
        Assert.Equal("2.1.1", CStr(linea("NUMPLANCUENTAD")).Trim())
        Assert.Equal("IVA crédito fiscal", CStr(linea("DESPLANCUENTAH")).Trim())
        Assert.Equal(Of Object)(9090.91D, linea("IMPUESTO"))

    End Sub

    <Fact>
    Public Sub DsRecorrerDescripcionMIVAIsDecidedByTheLastCodeGiven()

        ' Row 2 is the one with 5 in the sixth column, and with no third code, no codcompra column
        ' is expected.
        Dim tabla = debitos.DsRecorrerDescripcionMIVA("4", "5").Tables(0)
        Assert.Equal(2, tabla.Rows.Cast(Of DataRow).Single()("codmagiciva"))
        Assert.False(tabla.Columns.Contains("codcompra"))

        Assert.Equal(3, debitos.DsRecorrerDescripcionMIVA("4", "5", "7").Tables(0).Rows.Cast(Of DataRow).Single()("codmagiciva"))

        tabla = debitos.DsRecorrerDescripcionMIVA("4").Tables(0)
        Assert.Equal(1, tabla.Rows.Cast(Of DataRow).Single()("codmagiciva"))
        Assert.False(tabla.Columns.Contains("codcompra"))

        ' The call must throw when it is given no code at all.
        Assert.Throws(Of InvalidOperationException)(Sub() debitos.DsRecorrerDescripcionMIVA())

    End Sub

    <Fact>
    Public Sub DsRecorrerCuotasReturnsTheSalesInstallments()

        Dim cuotas = debitos.DsRecorrerCuotas(7)

        Assert.Equal("COBRANZA", cuotas.TableName)
        ' Matches the seeded row (7, 2, 1, 40000.00, 40000.00, '20270205', '20261205') with the
        ' third and fifth values left out.
        Assert.Equal(New Object() {7L, 2, 40000D, #2/5/2027#, #12/5/2026#}, cuotas.Rows.Cast(Of DataRow).Single(Function(f) f("CUOTA") = 2).ItemArray)
        Assert.Equal(2, cuotas.Rows.Count)

    End Sub

End Class
