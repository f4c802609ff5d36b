' Moves queued cash-register entries from a per-user SQLite file into a PostgreSQL database, then
' starts a separate sending program. Main first copies the SQLite file to a dated backup. procesa
' then reads every row of tmp_dinero, sends each to a handler chosen by its operacion text, and
' deletes the row only after that handler returns. Each handler writes one dinero row through
' insert_dinero, which returns the new id, and most handlers then add ledger lines to cuentas
' through insert_cuenta, using that id as the doc value. driver and lite_caja rebuild their
' connection strings from settings on every call, so no connection is shared between steps.
Imports System.Runtime.InteropServices
Imports Npgsql
Imports System.Data.SQLite
Imports System
Imports System.CodeDom
Imports System.Threading
Imports System.Diagnostics


Module Module1

    Public Declare Ansi Function BlockInput Lib "User32" (ByVal fBlockit As Boolean) As Boolean

    Public Sub Main()


        Console.WriteLine("OK")
        ' The backup is taken before procesa deletes any rows, so the copy still holds every entry
        ' queued for this run.
        respalda()
        procesa()

    End Sub


    ''' <summary>
    ''' Builds the SQLite file path from the home setting, then the Windows user name in upper case,
    ''' then caja.s3db. lite_caja builds the same path and wraps it in a connection string.
    ''' </summary>
    Private Function dir_caja()
        Dim dir As String = GetSetting("Prendario", "keys", "home", "")
        dir = My.Computer.FileSystem.CombinePath(dir, Environment.UserName.ToUpper)
        dir = My.Computer.FileSystem.CombinePath(dir, "caja.s3db")
        Return dir
    End Function

    Private Sub respalda()
        Dim bk As String = ""
        Dim sufijo As String = ""

        ' Finds the first unused backup name. It tries the file name plus "_" and today as
        ' yyyy_MM_dd, then the same name with "_1", "_2" and so on. If all 100001 names exist, bk
        ' keeps the last one and the copy below fails on that existing file.
        For i = 0 To 100000

            If i = 0 Then
                sufijo = "_" & Now.ToString("yyyy_MM_dd")
            Else
                sufijo = "_" & Now.ToString("yyyy_MM_dd") & "_" & i
            End If

            bk = dir_caja() & sufijo

            If IO.File.Exists(bk) = False Then
                Exit For
            End If

        Next

        ' File.Copy here does not overwrite. Any failure, including a missing source file, only
        ' prints a message, and processing goes on without a backup.
        Try
            IO.File.Copy(dir_caja(), bk)
            Console.WriteLine("respaldado")
        Catch ex As Exception
            Console.WriteLine("No se pudo Respaldar")
        End Try

    End Sub

    Private Sub procesa()

        ' All rows are loaded into memory before any handler runs, so the SQLite connection is
        ' already closed during the PostgreSQL work.
        Dim dt As DataTable = New DataTable

        Using cn As SQLiteConnection = New SQLiteConnection(lite_caja)
            Using cm As SQLiteCommand = New SQLiteCommand("select * from tmp_dinero ", cn)
                Using da As SQLiteDataAdapter = New SQLiteDataAdapter(cm)
                    cn.Open()
                    da.Fill(dt)
                    cn.Close()
                End Using
            End Using
        End Using

        ' A row is deleted only after its handler returns. An exception in a handler ends the run,
        ' and that row and all later ones stay queued for the next run. Rows whose operacion
        ' matches no case are deleted without writing anything.
        For Each dr As DataRow In dt.Rows

            ' Matching is on the exact text. "GASTO EN EFECTIVO" and "GASTO" share one handler,
            ' and the operacion value passed on keeps them apart in dinero.
            Select Case dr("operacion")
                Case "NUEVO"
                    procesaNuevo(dr)
                Case "REFRENDO"
                    ProcesaRefrendo(dr)
                Case "VENTA"
                    procesaVenta(dr)
                Case "SOBRANTE"
                    procesaSobrante(dr)
                Case "CIERRE DE CAJA"
                    procesaCierre(dr)
                Case "DOTACION DE CAJA"
                    procesaDotacion(dr)
                Case "INICIO DE CAJA"
                    procesaInicio(dr)
                Case "ABONO"
                    procesa_Abono(dr)
                Case "GASTO EN EFECTIVO"
                    procesa_gasto(dr)
                Case "GASTO"
                    procesa_gasto(dr)
                Case "DESCUENTO"
                    procesaDescuento(dr)
                Case "REIMPRESION"
                    procesaReimpresion(dr)
                Case "DESEMPEÑO"
                    procesaDesempenio(dr)
                Case "REMANENTE"
                    procesaRemanente(dr)
            End Select

            Using cn As SQLiteConnection = New SQLiteConnection(lite_caja)
                Using cm As SQLiteCommand = New SQLiteCommand("delete from tmp_dinero where id =@id", cn)
                    cm.Parameters.AddWithValue("@id", dr("id"))
                    cn.Open()
                    cm.ExecuteNonQuery()
                    cn.Close()
                End Using
            End Using

            ' Pauses one second after each row, so a queue of n rows takes at least n seconds.
            Thread.Sleep(1000)

        Next

        ' Once the queue is drained, starts the program named by the pren_send setting with the
        ' argument SEND and does not wait for it. An empty setting makes Start throw.
        Dim pr As Process = New Process
        pr.StartInfo.FileName = GetSetting("prendario", "keys", "pren_send", "")
        pr.StartInfo.Arguments = "SEND"
        pr.Start()

    End Sub

    ''' <summary>
    ''' Records a collected remainder: an abono equal to capital in dinero and a CARGO line of the
    ''' same amount on 633R. Val turns a non-numeric capital into 0.
    ''' </summary>
    Private Sub procesaRemanente(ByVal r As DataRow)
        Console.WriteLine("Insertando: " & r("operacion").ToString & " " & r("referencia").ToString)

        ' CDate parses the stored text using the current culture. The result is reformatted so
        ' PostgreSQL gets HH:mm:ss and yyyy-MM-dd strings; every handler repeats this pattern.
        Dim hora As Date = CDate(r("hora").ToString)
        Dim fec As Date = CDate(r("fecha").ToString)

        Dim hr As String = hora.ToString("HH:mm:ss")
        Dim fech As String = fec.ToString("yyyy-MM-dd")

        Dim refx As String = r("referencia").ToString
        Dim capital As Double = Val(r("capital").ToString)

        ' The row's referencia goes in unchanged. If dinero already holds it, the id lookup still
        ' takes this row, the newest one.
        Dim iddin As Integer = insert_dinero(0, capital, "COBRO DE REMANENTE", "REMANENTE", r("contrato"), 0, refx, hr, fech, "NO")
        insert_cuenta("633R", fech, hr, "CARGO", iddin, capital)

    End Sub

    Private Sub procesaReimpresion(ByVal r As DataRow)
        Console.WriteLine("Insertando: " & r("operacion").ToString & " " & r("referencia").ToString)

        Dim hora As Date = CDate(r("hora").ToString)
        Dim fec As Date = CDate(r("fecha").ToString)

        Dim hr As String = hora.ToString("HH:mm:ss")
        Dim fech As String = fec.ToString("yyyy-MM-dd")

        Dim refx As String = r("referencia").ToString

        ' Reads the divisor from the iva setting. CDbl throws when the setting is empty or not
        ' numeric.
        Dim iva As Double = CDbl(GetSetting("prendario", "keys", "iva", ""))


        Dim capital As Double = Val(r("capital").ToString)

        Dim cantidad As Double


        ' Splits capital into a base and a remainder. With capital 116 and a setting of 1.16,
        ' cantidad is 100 and iva becomes 16, so the two ledger lines add back to capital. A
        ' setting of 0 gives an infinite cantidad, because this is Double division.
        cantidad = capital / iva


        iva = capital - cantidad


        ' The referencia goes in unchanged, as in procesaRemanente.
        Dim iddin As Integer = insert_dinero(capital, 0, "REIMPRESION", "REIMPRESION", r("contrato"), 0, refx, hr, fech, "NO")
        insert_cuenta("621R", fech, hr, "ABONO", iddin, cantidad)
        insert_cuenta("621", fech, hr, "ABONO", iddin, iva)


    End Sub

    ''' <summary>
    ''' Records an expense as an abono in dinero with no contract or item, plus a CARGO line on
    ''' account 100. concepto and operacion come straight from the queued row.
    ''' </summary>
    Private Sub procesa_gasto(ByVal r As DataRow)
        Console.WriteLine("Insertando: " & r("operacion").ToString & " " & r("referencia").ToString)

        Dim hora As Date = CDate(r("hora").ToString)
        Dim fec As Date = CDate(r("fecha").ToString)

        Dim hr As String = hora.ToString("HH:mm:ss")
        Dim fech As String = fec.ToString("yyyy-MM-dd")

        Dim refx As String = r("referencia").ToString

        ' The referencia goes in unchanged, as in procesaRemanente.
        Dim iddin As Integer = insert_dinero(0, Val(r("capital")), r("concepto"), r("operacion"), 0, 0, refx, hr, fech, "NO")
        insert_cuenta("100", fech, hr, "CARGO", iddin, Val(r("capital")))
    End Sub

    ''' <summary>
    ''' Records a capital payment as a cargo, with a matching ABONO line on 121. r("capital") goes
    ''' in without Val, so it must convert to Double and contrato to Integer, or the implicit
    ''' conversion throws.
    ''' </summary>
    Private Sub procesa_Abono(ByVal r As DataRow)
        Console.WriteLine("Insertando: " & r("operacion").ToString & " " & r("referencia").ToString)

        Dim hora As Date = CDate(r("hora").ToString)
        Dim fec As Date = CDate(r("fecha").ToString)

        Dim hr As String = hora.ToString("HH:mm:ss")
        Dim fech As String = fec.ToString("yyyy-MM-dd")

        Dim refx As String = r("referencia").ToString

        ' The referencia goes in unchanged, as in procesaRemanente.
        Dim iddin As Integer = insert_dinero(r("capital"), 0, "ABONO A CAPITAL", "ABONO", r("contrato"), 0, refx, hr, fech, "NO")
        insert_cuenta("121", fech, hr, "ABONO", iddin, r("capital"))


    End Sub

    ''' <summary>
    ''' Records a discount as a negative abono and a negative CARGO line: capital 50 gives an abono
    ''' of -50 and an importe of -50. Its GUID referencia is never replaced, so the row points to
    ''' the item only through the prenda column.
    ''' </summary>
    Private Sub procesaDescuento(ByVal r As DataRow)
        Console.WriteLine("Insertando: " & r("operacion").ToString & " " & r("referencia").ToString)

        Dim hora As Date = CDate(r("hora").ToString)
        Dim fec As Date = CDate(r("fecha").ToString)

        Dim hr As String = hora.ToString("HH:mm:ss")
        Dim fech As String = fec.ToString("yyyy-MM-dd")

        Dim refx As String = Guid.NewGuid.ToString

        Dim iddin As Integer = insert_dinero(0, -Val(r("capital")), r("concepto"), r("operacion"), 0, r("prenda"), refx, hr, fech, "PRENDA")
        insert_cuenta("DESCUENTO", fech, hr, "CARGO", iddin, -Val(r("capital")))

    End Sub

    ''' <summary>
    ''' Records a closing as an abono equal to capital, with a CARGO line on 111. The GUID stays as
    ''' referencia.
    ''' </summary>
    Private Sub procesaCierre(ByVal r As DataRow)
        Console.WriteLine("Insertando: " & r("operacion").ToString & " " & r("referencia").ToString)

        Dim hora As Date = CDate(r("hora").ToString)
        Dim fec As Date = CDate(r("fecha").ToString)

        Dim hr As String = hora.ToString("HH:mm:ss")
        Dim fech As String = fec.ToString("yyyy-MM-dd")

        Dim refx As String = Guid.NewGuid.ToString


        Dim iddin As Integer = insert_dinero(0, r("capital"), r("concepto"), r("operacion"), 0, 0, refx, hr, fech, "NO")
        insert_cuenta("111", fech, hr, "CARGO", iddin, r("capital"))
    End Sub

    ''' <summary>
    ''' Records an opening as a cargo in dinero only. No ledger line is written, so the returned id
    ''' is not kept.
    ''' </summary>
    Private Sub procesaInicio(ByVal r As DataRow)
        Console.WriteLine("Insertando: " & r("operacion").ToString & " " & r("referencia").ToString)


        Dim hora As Date = CDate(r("hora").ToString)
        Dim fec As Date = CDate(r("fecha").ToString)

        Dim hr As String = hora.ToString("HH:mm:ss")
        Dim fech As String = fec.ToString("yyyy-MM-dd")

        Dim refx As String = Guid.NewGuid.ToString


        insert_dinero(r("capital"), 0, r("concepto"), r("operacion"), 0, 0, refx, hr, fech, "NO")
    End Sub

    ''' <summary>
    ''' Records a cash allotment as a cargo in dinero, with an ABONO line of the same amount on
    ''' DOTACION.
    ''' </summary>
    Private Sub procesaDotacion(ByVal r As DataRow)
        Console.WriteLine("Insertando: " & r("operacion").ToString & " " & r("referencia").ToString)

        Dim hora As Date = CDate(r("hora").ToString)
        Dim fec As Date = CDate(r("fecha").ToString)

        Dim hr As String = hora.ToString("HH:mm:ss")
        Dim fech As String = fec.ToString("yyyy-MM-dd")

        Dim refx As String = Guid.NewGuid.ToString


        Dim iddin As Integer = insert_dinero(r("capital"), 0, r("concepto"), r("operacion"), 0, 0, refx, hr, fech, "NO")
        insert_cuenta("DOTACION", fech, hr, "ABONO", iddin, r("capital"))
    End Sub

    ''' <summary>
    ''' Has the same shape as procesaDotacion, with the ledger line on SOBRANTE.
    ''' </summary>
    Private Sub procesaSobrante(ByVal r As DataRow)
        Console.WriteLine("Insertando: " & r("operacion").ToString & " " & r("referencia").ToString)

        Dim hora As Date = CDate(r("hora").ToString)
        Dim fec As Date = CDate(r("fecha").ToString)

        Dim hr As String = hora.ToString("HH:mm:ss")
        Dim fech As String = fec.ToString("yyyy-MM-dd")

        Dim refx As String = Guid.NewGuid.ToString


        Dim iddin As Integer = insert_dinero(r("capital"), 0, r("concepto"), r("operacion"), 0, 0, refx, hr, fech, "NO")
        insert_cuenta("SOBRANTE", fech, hr, "ABONO", iddin, r("capital"))
    End Sub

    ''' <summary>
    ''' Records a sale. The cargo is the sum of eight amount columns, and each amount then gets its
    ''' own ABONO line, so the lines add up to the cargo. For example, capital 500, interes 40, iva
    ''' 6.4 and the rest 0 give a cargo of 546.4.
    ''' </summary>
    Private Sub procesaVenta(ByVal r As DataRow)
        Console.WriteLine("Insertando: " & r("operacion").ToString & " " & r("referencia").ToString)

        Dim hora As Date = CDate(r("hora").ToString)
        Dim fec As Date = CDate(r("fecha").ToString)

        Dim hr As String = hora.ToString("HH:mm:ss")
        Dim fech As String = fec.ToString("yyyy-MM-dd")

        Dim refx As String = Guid.NewGuid.ToString

        Dim monto As Double = 0

        monto = r("capital") + r("interes") + r("almacenaje") + r("int_mor") + r("alm_mor") + r("comision") + r("iva") + r("red")

        ' Inserts the row under a fresh GUID so insert_dinero can find its id without matching
        ' earlier rows. Only after that is referencia replaced by the item number.
        Dim iddin As Integer = insert_dinero(monto, 0, r("concepto"), r("operacion"), r("contrato"), r("prenda"), refx, hr, fech, "PRENDA")

        Using cn As NpgsqlConnection = New NpgsqlConnection(driver())
            Using cm As NpgsqlCommand = New NpgsqlCommand()
                cm.Connection = cn
                cm.CommandText = "update dinero set referencia = @refx where id = @id"
                cm.Parameters.AddWithValue("@refx", r("prenda").ToString)
                cm.Parameters.AddWithValue("@id", iddin)
                cn.Open()
                cm.ExecuteNonQuery()
                cn.Close()
            End Using
        End Using

        insert_cuenta("121", fech, hr, "ABONO", iddin, r("capital"))
        insert_cuenta("633", fech, hr, "ABONO", iddin, r("interes"))
        insert_cuenta("633A", fech, hr, "ABONO", iddin, r("almacenaje"))
        insert_cuenta("633X", fech, hr, "ABONO", iddin, r("int_mor"))
        insert_cuenta("633AX", fech, hr, "ABONO", iddin, r("alm_mor"))
        insert_cuenta("633C", fech, hr, "ABONO", iddin, r("comision"))
        insert_cuenta("621", fech, hr, "ABONO", iddin, r("iva"))
        insert_cuenta("633R", fech, hr, "ABONO", iddin, r("red"))

    End Sub

    ''' <summary>
    ''' Works like procesaVenta, with these differences: penalizacion replaces comision, doc is
    ''' CONTRATO, the contract number becomes the final referencia, interest parts go to the 632
    ''' accounts, and red goes to REDONDEO.
    ''' </summary>
    Private Sub procesaDesempenio(ByVal r As DataRow)
        Console.WriteLine("Insertando: " & r("operacion").ToString & " " & r("referencia").ToString)

        Dim hora As Date = CDate(r("hora").ToString)
        Dim fec As Date = CDate(r("fecha").ToString)

        Dim hr As String = hora.ToString("HH:mm:ss")
        Dim fech As String = fec.ToString("yyyy-MM-dd")

        Dim refx As String = Guid.NewGuid.ToString

        Dim monto As Double = 0

        monto = r("capital") + r("interes") + r("almacenaje") + r("int_mor") + r("alm_mor") + r("penalizacion") + r("iva") + r("red")

        Dim iddin As Integer = insert_dinero(monto, 0, r("concepto"), r("operacion"), r("contrato"), r("prenda"), refx, hr, fech, "CONTRATO")

        Using cn As NpgsqlConnection = New NpgsqlConnection(driver())
            Using cm As NpgsqlCommand = New NpgsqlCommand()
                cm.Connection = cn
                cm.CommandText = "update dinero set referencia = @refx where id = @id"
                cm.Parameters.AddWithValue("@refx", r("contrato").ToString)
                cm.Parameters.AddWithValue("@id", iddin)
                cn.Open()
                cm.ExecuteNonQuery()
                cn.Close()
            End Using
        End Using

        insert_cuenta("121", fech, hr, "ABONO", iddin, r("capital"))
        insert_cuenta("632", fech, hr, "ABONO", iddin, r("interes"))
        insert_cuenta("632A", fech, hr, "ABONO", iddin, r("almacenaje"))
        insert_cuenta("632X", fech, hr, "ABONO", iddin, r("int_mor"))
        insert_cuenta("632AX", fech, hr, "ABONO", iddin, r("alm_mor"))
        insert_cuenta("632PX", fech, hr, "ABONO", iddin, r("penalizacion"))
        insert_cuenta("621", fech, hr, "ABONO", iddin, r("iva"))
        insert_cuenta("REDONDEO", fech, hr, "ABONO", iddin, r("red"))

    End Sub

    ''' <summary>
    ''' Records a new loan. Capital goes out as an abono with a CARGO line on 121. The dinero row
    ''' then takes the queued referencia, and the contract is set to ACTIVO.
    ''' </summary>
    Private Sub procesaNuevo(ByVal r As DataRow)
        Console.WriteLine("Insertando: " & r("operacion").ToString & " " & r("referencia").ToString)

        Dim hora As Date = CDate(r("hora").ToString)
        Dim fec As Date = CDate(r("fecha").ToString)

        Dim refx As String = Guid.NewGuid.ToString
        Dim iddin As Integer = insert_dinero(0, r("capital"), r("concepto"), r("operacion"), r("contrato"), 0, refx, hora.ToString("HH:mm:ss"), fec.ToString("yyyy-MM-dd"), "CONTRATO")
        insert_cuenta("121", fec.ToString("yyyy-MM-dd"), hora.ToString("HH:mm:ss"), "CARGO", iddin, r("capital"))

        Using cn As NpgsqlConnection = New NpgsqlConnection(driver())
            Using cm As NpgsqlCommand = New NpgsqlCommand()
                cm.Connection = cn
                cm.CommandText = "update dinero set referencia = @refx where id = @id"
                cm.Parameters.AddWithValue("@refx", r("referencia").ToString)
                cm.Parameters.AddWithValue("@id", iddin)
                cn.Open()
                cm.ExecuteNonQuery()
                cn.Close()

                ' Reuses the same command and connection. The connection is reopened because it
                ' was closed above, and @cont is added to the parameters already on the command.
                cm.CommandText = "update contratos set estatus ='ACTIVO' WHERE contrato =@cont"
                cm.Parameters.AddWithValue("@cont", r("contrato"))
                cn.Open()
                cm.ExecuteNonQuery()
                cn.Close()
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Records a renewal with prenda 0 and doc CONTRATO. referencia ends as the contract number,
    ''' the interest parts go to the 631 accounts, and red goes to REDONDEO.
    ''' </summary>
    Private Sub ProcesaRefrendo(ByVal r As DataRow)
        Console.WriteLine("Insertando: " & r("operacion").ToString & " " & r("referencia").ToString)

        Dim hora As Date = CDate(r("hora").ToString)
        Dim fec As Date = CDate(r("fecha").ToString)

        Dim hr As String = hora.ToString("HH:mm:ss")
        Dim fech As String = fec.ToString("yyyy-MM-dd")

        Dim refx As String = Guid.NewGuid.ToString

        Dim monto As Double = 0

        ' Each part of the total, capital included, gets its own ledger line below.
        monto = r("capital") + r("interes") + r("almacenaje") + r("int_mor") + r("alm_mor") + r("penalizacion") + r("iva") + r("red")

        Dim iddin As Integer = insert_dinero(monto, 0, r("concepto"), r("operacion"), r("contrato"), 0, refx, hr, fech, "CONTRATO")

        Using cn As NpgsqlConnection = New NpgsqlConnection(driver())
            Using cm As NpgsqlCommand = New NpgsqlCommand()
                cm.Connection = cn
                cm.CommandText = "update dinero set referencia = @refx where id = @id"
                cm.Parameters.AddWithValue("@refx", r("contrato").ToString)
                cm.Parameters.AddWithValue("@id", iddin)
                cn.Open()
                cm.ExecuteNonQuery()
                cn.Close()
            End Using
        End Using

        insert_cuenta("121", fech, hr, "ABONO", iddin, r("capital"))
        insert_cuenta("621", fech, hr, "ABONO", iddin, r("iva"))
        insert_cuenta("631", fech, hr, "ABONO", iddin, r("interes"))
        insert_cuenta("631A", fech, hr, "ABONO", iddin, r("almacenaje"))
        insert_cuenta("631X", fech, hr, "ABONO", iddin, r("int_mor"))
        insert_cuenta("631AX", fech, hr, "ABONO", iddin, r("alm_mor"))
        insert_cuenta("631PX", fech, hr, "ABONO", iddin, r("penalizacion"))
        insert_cuenta("REDONDEO", fech, hr, "ABONO", iddin, r("red"))
    End Sub

    ''' <summary>
    ''' Adds one ledger line per call, on its own connection. refx is a String, so callers passing
    ''' the Integer id store its decimal text in doc, which ties the line to its dinero row. Zero
    ''' amounts are still written as lines.
    ''' </summary>
    Private Sub insert_cuenta(ByVal cuenta As String, ByVal fecha As String, ByVal hora As String, ByVal tipo As String, ByVal refx As String, ByVal importe As Double)
        Using cn As NpgsqlConnection = New NpgsqlConnection(driver())
            Using cm As NpgsqlCommand = New NpgsqlCommand
                cm.Connection = cn
                cm.CommandText = "insert into cuentas (cuenta,fecha,hora,tipo,doc,importe) values(@cuenta,@fecha,@hora,@tipo,@refx,@importe)"
                cm.Parameters.AddWithValue("@cuenta", cuenta)
                cm.Parameters.AddWithValue("@fecha", fecha)
                cm.Parameters.AddWithValue("@hora", hora)
                cm.Parameters.AddWithValue("@tipo", tipo)
                cm.Parameters.AddWithValue("@refx", refx)
                cm.Parameters.AddWithValue("@importe", importe)
                cn.Open()
                cm.ExecuteNonQuery()
                cn.Close()
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Inserts one dinero row and returns its id. usuario is the upper-cased Windows user name.
    ''' fecha is sent as text, and hora is cast to time(0) in SQL, which drops fractions of a
    ''' second. contrato and prenda are Integer, so the Object values callers pass are converted
    ''' implicitly.
    ''' </summary>
    Private Function insert_dinero(ByVal cargo As Double, ByVal abono As Double, ByVal concepto As String, ByVal operacion As String, ByVal contrato As Integer, ByVal prenda As Integer, ByVal refx As String, ByVal hora As String, ByVal fecha As String, ByVal doc As String) As Integer
        Dim iddin As Integer = 0

        Using cn As NpgsqlConnection = New NpgsqlConnection(driver())
            Using cm As NpgsqlCommand = New NpgsqlCommand("insert into dinero (cargo,abono,usuario,fecha,concepto,operacion,contrato,prenda,referencia,hora,doc) values(@cargo,@abono,@usuario,@fecha,@concepto,@operacion,@cont,@prenda,@ref,@hora::time(0),@doc)", cn)
                cm.Parameters.AddWithValue("@cargo", cargo)
                cm.Parameters.AddWithValue("@abono", abono)
                cm.Parameters.AddWithValue("@usuario", Environment.UserName.ToUpper)
                cm.Parameters.AddWithValue("@fecha", fecha)
                cm.Parameters.AddWithValue("@concepto", concepto)
                cm.Parameters.AddWithValue("@operacion", operacion)
                cm.Parameters.AddWithValue("@cont", contrato)
                cm.Parameters.AddWithValue("@prenda", prenda)
                cm.Parameters.AddWithValue("@ref", refx)
                cm.Parameters.AddWithValue("@hora", hora)
                cm.Parameters.AddWithValue("@doc", doc)
                cn.Open()
                cm.ExecuteNonQuery()
                cn.Close()
                ' The insert's parameters stay on the command, so this lookup reuses @ref. The new
                ' row's id is found only through referencia, which is why most callers insert a
                ' fresh GUID and rewrite referencia afterwards. If several rows share the value,
                ' max(id) picks the newest, the row just inserted.
                cm.CommandText = "select max(id) from dinero where referencia = @ref"
                cn.Open()
                ' If no row matched, max returns NULL, and assigning that to an Integer throws.
                iddin = cm.ExecuteScalar
                cn.Close()
            End Using
        End Using

        Return iddin

    End Function

    ''' <summary>
    ''' Builds the PostgreSQL connection string on each call, with a fixed database and user name
    ''' and with host and password taken from settings. Timeout is the connect timeout in seconds.
    ''' GetSetting section names are registry keys, which are case-insensitive, so "Keys" here and
    ''' "keys" elsewhere read the same place.
    ''' </summary>
    Public Function driver() As String
        Dim b As New NpgsqlConnectionStringBuilder
        b.Database = "senet"
        b.Host = GetSetting("Prendario", "Keys", "server", "")
        b.Password = GetSetting("Prendario", "Keys", "password", "")
        b.UserName = "postgres"
        b.Timeout = 1000
        Return b.ConnectionString
    End Function

    ''' <summary>
    ''' Wraps the same path as dir_caja in a SQLite "Data Source=" string. procesa uses it both to
    ''' read queued rows and to delete them.
    ''' </summary>
    Public Function lite_caja() As String
        Dim dir As String = GetSetting("Prendario", "keys", "home", "")
        dir = My.Computer.FileSystem.CombinePath(dir, Environment.UserName.ToUpper)
        dir = My.Computer.FileSystem.CombinePath(dir, "caja.s3db")

        Return "Data Source=" & dir & ";"

    End Function

End Module
