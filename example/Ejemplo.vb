''' <summary>
''' Runs the public method of DebitosCliente named on the command line with the arguments that
''' follow it, and prints what comes back.
''' </summary>
Module Ejemplo

    Sub Main(args As String())

        Dim resultado = CallByName(New DebitosCliente, args(0), CallType.Method, args.Skip(1).ToArray())

        If TypeOf resultado Is DataSet Then
            For Each tabla As DataTable In resultado.Tables
                Imprimir(tabla)
            Next
        ElseIf TypeOf resultado Is IDataReader Then
            Dim tabla As New DataTable
            tabla.Load(resultado)
            resultado.Close()
            Imprimir(tabla)
        ElseIf TypeOf resultado Is DataTable Then
            Imprimir(resultado)
        Else
            Console.WriteLine(resultado)
        End If

    End Sub

    Sub Imprimir(tabla As DataTable)

        Console.WriteLine(String.Join(vbTab, tabla.Columns.Cast(Of DataColumn)))

        For Each fila As DataRow In tabla.Rows
            Console.WriteLine(String.Join(vbTab, fila.ItemArray))
        Next

    End Sub

End Module
