' A stand-in for SQL Server, for development and tests only. It listens on 127.0.0.1 and speaks
' enough TDS 7.4 to Mono's System.Data.SqlClient: PRELOGIN without encryption, LOGIN7 (any
' login is taken), SQL batches and sp_executesql calls. Each statement is handed on to
' PostgreSQL through Npgsql, one PostgreSQL session per client connection.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Npgsql
Imports NpgsqlTypes

Module Servidor

    ' Latin1_General_CI_AS, the collation of every text column and of the server.
    ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}

    ''' <summary>Arguments: the port to listen on and the Npgsql connection string.</summary>
    Sub Main(args As String())

        Dim escucha As New TcpListener(IPAddress.Loopback, CInt(args(0)))

        escucha.Start()

        Do
            Dim cliente = escucha.AcceptTcpClient()
            Dim hilo As New Thread(Sub() Atender(cliente, args(1))) With {.IsBackground = True}
            hilo.Start()
        Loop

    End Sub

    Sub Atender(cliente As TcpClient, cadena As String)

        Using red = cliente.GetStream(), pg As New NpgsqlConnection(cadena)
            Try
                Do
                    Dim tipo As Byte
                    Dim msg = Leer(red, tipo)
                    Select Case tipo
                        Case &H12
                            ' VERSION at offset 11 and ENCRYPTION at 17: 2, not supported.
                            Enviar(red, {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, 2})
                        Case &H10
                            pg.Open()
                            Enviar(red, Login())
                        Case &H1
                            Dim inicio = BitConverter.ToInt32(msg, 0)
                            Enviar(red, Ejecutar(pg, Encoding.Unicode.GetString(msg, inicio, msg.Length - inicio), {}))
                        Case &H3
                            Enviar(red, Rpc(pg, msg))
                    End Select
                Loop
            Catch ex As IOException
            End Try
        End Using

    End Sub

    ''' <summary>Reads the packets of one message up to the one marked end of message.</summary>
    Function Leer(red As Stream, ByRef tipo As Byte) As Byte()

        Dim msg As New MemoryStream
        Dim cabecera(7) As Byte

        Do
            red.ReadExactly(cabecera)
            tipo = cabecera(0)
            Dim datos(cabecera(2) * 256 + cabecera(3) - 9) As Byte
            red.ReadExactly(datos)
            msg.Write(datos)
        Loop Until (cabecera(1) And 1) = 1

        Return msg.ToArray()

    End Function

    ''' <summary>Sends a tabular result in packets of at most 4096 bytes, the size Login sets.</summary>
    Sub Enviar(red As Stream, msg As Byte())

        Dim pos = 0
        Dim numero = 1

        Do
            Dim largo = Math.Min(4088, msg.Length - pos)
            Dim fin = If(pos + largo = msg.Length, 1, 0)
            red.Write({4, fin, (largo + 8) >> 8, (largo + 8) And 255, 0, 0, numero And 255, 0})
            red.Write(msg, pos, largo)
            pos += largo
            numero += 1
        Loop Until pos = msg.Length

    End Sub

    ''' <summary>Writes a token whose body follows its 2-byte length.</summary>
    Sub Token(w As BinaryWriter, tipo As Byte, cuerpo As Action(Of BinaryWriter))

        Dim m As New MemoryStream

        cuerpo(New BinaryWriter(m))
        w.Write(tipo)
        w.Write(CShort(m.Length))
        w.Write(m.ToArray())

    End Sub

    Sub Texto(w As BinaryWriter, s As String)

        w.Write(CByte(s.Length))
        w.Write(Encoding.Unicode.GetBytes(s))

    End Sub

    Sub Done(w As BinaryWriter, estado As Short, filas As Long)

        w.Write(CByte(&HFD))
        w.Write(estado)
        w.Write(CShort(0))
        w.Write(filas)

    End Sub

    Function Login() As Byte()

        Dim m As New MemoryStream
        Dim w As New BinaryWriter(m)

        Token(w, &HE3, Sub(x)
                           x.Write(CByte(4))
                           Texto(x, "4096")
                           Texto(x, "")
                       End Sub)
        Token(w, &HE3, Sub(x)
                           x.Write(New Byte() {7, 5})
                           x.Write(Collation)
                           x.Write(CByte(0))
                       End Sub)
        Token(w, &HAD, Sub(x)
                           x.Write(New Byte() {1, &H74, 0, 0, 4})
                           Texto(x, "SqlServer")
                           x.Write(New Byte() {16, 0, 0, 0})
                       End Sub)
        Done(w, 0, 0)

        Return m.ToArray()

    End Function

    ''' <summary>
    ''' sp_executesql: the statement, then the declaration of its parameters, then their values.
    ''' The values go to PostgreSQL untyped, so that it infers each type from its use.
    ''' </summary>
    Function Rpc(pg As NpgsqlConnection, msg As Byte()) As Byte()

        Dim r As New BinaryReader(New MemoryStream(msg))
        Dim sql As String = Nothing
        Dim parametros As New List(Of NpgsqlParameter)

        r.BaseStream.Position = BitConverter.ToInt32(msg, 0)
        Dim nombreProc = r.ReadUInt16()
        r.ReadBytes(If(nombreProc = &HFFFF, 2, nombreProc * 2) + 2)

        Dim i = 0
        While r.BaseStream.Position < msg.Length
            Dim nombre = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            r.ReadByte()
            Dim valor = LeerValor(r)
            If i = 0 Then
                sql = valor
            ElseIf i > 1 Then
                parametros.Add(New NpgsqlParameter(nombre, NpgsqlDbType.Unknown) With {.Value = valor})
            End If
            i += 1
        End While

        Return Ejecutar(pg, sql, parametros.ToArray())

    End Function

    ''' <summary>Reads an nvarchar parameter, sent with a 2-byte length or, past 4000
    ''' characters, in chunks.</summary>
    Function LeerValor(r As BinaryReader) As Object

        Dim tipo = r.ReadByte()

        If tipo <> &HE7 Then Throw New NotSupportedException("parameter type " & tipo)

        Dim maximo = r.ReadUInt16()
        r.ReadBytes(5)
        If maximo < &HFFFF Then
            Dim largo = r.ReadUInt16()
            Return If(largo = &HFFFF, DBNull.Value, Encoding.Unicode.GetString(r.ReadBytes(largo)))
        End If

        If r.ReadUInt64() = UInt64.MaxValue Then Return DBNull.Value
        Dim m As New MemoryStream
        Do
            Dim trozo = r.ReadUInt32()
            If trozo = 0 Then Exit Do
            m.Write(r.ReadBytes(trozo))
        Loop
        Return Encoding.Unicode.GetString(m.ToArray())

    End Function

    ''' <summary>
    ''' Runs a batch on PostgreSQL and returns its result sets, each closed by a DONE token, or
    ''' the error as an ERROR token. Only convert(varchar(n), x, 103) is rewritten: the rest of
    ''' the T-SQL is given meaning by setup.sql.
    ''' </summary>
    Function Ejecutar(pg As NpgsqlConnection, sql As String, parametros As NpgsqlParameter()) As Byte()

        Dim m As New MemoryStream
        Dim w As New BinaryWriter(m)
        Dim filas As Long = -1

        sql = Regex.Replace(sql, "convert\s*\(\s*varchar\s*\(\s*\d+\s*\)\s*,\s*([\w.]+)\s*,\s*103\s*\)", "to_char($1, 'DD/MM/YYYY')", RegexOptions.IgnoreCase)

        Try
            Using cmd As New NpgsqlCommand(sql, pg)
                cmd.Parameters.AddRange(parametros)
                Using dr = cmd.ExecuteReader()
                    Do
                        If dr.FieldCount > 0 Then
                            If filas >= 0 Then Done(w, &H11, filas)
                            filas = Resultado(w, dr)
                        End If
                    Loop While dr.NextResult()
                    Done(w, &H10, If(filas >= 0, filas, Math.Max(dr.RecordsAffected, 0)))
                End Using
            End Using
        Catch ex As Exception
            Token(w, &HAA, Sub(x)
                               x.Write(50000)
                               x.Write(New Byte() {1, 16})
                               x.Write(CShort(ex.Message.Length))
                               x.Write(Encoding.Unicode.GetBytes(ex.Message))
                               Texto(x, "SqlServer")
                               Texto(x, "")
                               x.Write(1)
                           End Sub)
            Done(w, 2, 0)
        End Try

        Return m.ToArray()

    End Function

    ''' <summary>
    ''' Writes the columns and rows of one result set and returns the row count. A decimal
    ''' column takes the largest scale among its values, so that every value stays exact.
    ''' </summary>
    Function Resultado(w As BinaryWriter, dr As NpgsqlDataReader) As Long

        Dim filas As New List(Of Object())
        Dim tipos(dr.FieldCount - 1) As TypeCode
        Dim escalas(dr.FieldCount - 1) As Byte

        While dr.Read()
            Dim fila(dr.FieldCount - 1) As Object
            dr.GetValues(fila)
            filas.Add(fila)
        End While

        w.Write(CByte(&H81))
        w.Write(CShort(dr.FieldCount))
        For i = 0 To dr.FieldCount - 1
            tipos(i) = Type.GetTypeCode(dr.GetFieldType(i))
            w.Write(0)
            w.Write(CShort(1))
            Select Case tipos(i)
                Case TypeCode.Int32
                    w.Write(New Byte() {&H26, 4})
                Case TypeCode.Int64
                    w.Write(New Byte() {&H26, 8})
                Case TypeCode.Decimal
                    For Each fila In filas
                        If TypeOf fila(i) Is Decimal Then escalas(i) = Math.Max(escalas(i), fila(i).Scale)
                    Next
                    w.Write(New Byte() {&H6A, 17, 38, escalas(i)})
                Case TypeCode.DateTime
                    w.Write(New Byte() {&H6F, 8})
                Case TypeCode.Boolean
                    w.Write(New Byte() {&H68, 1})
                Case Else
                    tipos(i) = TypeCode.String
                    w.Write(New Byte() {&HE7, &H40, &H1F})
                    w.Write(Collation)
            End Select
            Texto(w, dr.GetName(i))
        Next

        For Each fila In filas
            w.Write(CByte(&HD1))
            For i = 0 To fila.Length - 1
                Valor(w, tipos(i), escalas(i), fila(i))
            Next
        Next

        Return filas.Count

    End Function

    Sub Valor(w As BinaryWriter, tipo As TypeCode, escala As Byte, v As Object)

        If v Is DBNull.Value Then
            If tipo = TypeCode.String Then w.Write(CShort(-1)) Else w.Write(CByte(0))
            Return
        End If

        Select Case tipo
            Case TypeCode.Int32
                w.Write(CByte(4))
                w.Write(CInt(v))
            Case TypeCode.Int64
                w.Write(CByte(8))
                w.Write(CLng(v))
            Case TypeCode.Decimal
                ' Adding a zero of the column's scale raises the value to that scale exactly.
                Dim partes = Decimal.GetBits(CDec(v) + New Decimal(0, 0, 0, False, escala))
                w.Write(New Byte() {17, If(partes(3) < 0, 0, 1)})
                w.Write(partes(0))
                w.Write(partes(1))
                w.Write(partes(2))
                w.Write(0)
            Case TypeCode.DateTime
                Dim fecha As Date = v
                w.Write(CByte(8))
                w.Write((fecha.Date - #1/1/1900#).Days)
                w.Write(CInt(Math.Round(fecha.TimeOfDay.TotalMilliseconds * 0.3)))
            Case TypeCode.Boolean
                w.Write(New Byte() {1, If(v, 1, 0)})
            Case Else
                Dim datos = Encoding.Unicode.GetBytes(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))
                w.Write(CShort(datos.Length))
                w.Write(datos)
        End Select

    End Sub

End Module
