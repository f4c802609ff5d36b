' Moves queued cash-register movements from the local SQLite file caja.s3db into the PostgreSQL
' ledger, then starts an external sender program. On load the form backs up the caja file, reads
' every row of tmp_dinero, and hands each row to a handler chosen by its operacion text. Each
' handler writes one dinero row through insert_dinero, and most also write cuentas rows through
' insert_cuenta, keyed by the new dinero id. A queue row is deleted only after its handler
' returns, and the application ends once procesa returns. Paths and connection strings come from
' registry settings under Prendario plus the Windows user name, and ListBox1 serves as the
' progress log.
Imports System.Data.SQLite
Imports System.Threading

Public Class procesar
    Public Declare Function BlockInput Lib "User32" (ByVal fBlockit As Boolean) As Boolean

    ''' <summary>
    ''' Runs the work on a separate thread so the form can show itself and ListBox1 can repaint
    ''' while rows are posted.
    ''' </summary>
    Private Sub procesar_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        ' Turns off the cross-thread check, so acciones, which runs on the worker thread, can add
        ' lines to ListBox1 directly.
        Control.CheckForIllegalCrossThreadCalls = False
        Dim t As New Thread(AddressOf acciones)

        t.Start()
    End Sub
    ''' <summary>
    ''' The backup comes first, so a copy of caja.s3db that still holds the queued rows exists
    ''' before procesa deletes them. End then terminates the whole application, closing this form.
    ''' </summary>
    Private Sub acciones()

        respalda(dir_caja())
        procesa()

        End

    End Sub
    ''' <summary>
    ''' Builds home\USERNAME\&lt;sucursal&gt;.sqlite from the registry home and sucursal settings.
    ''' lite_SUC builds the same path, so the two must change together.
    ''' </summary>
    Private Function dir_sucursal()
        Dim path As String

        path = GetSetting("Prendario", "keys", "home", "")
        Dim sucursal As String = GetSetting("prendario", "keys", "sucursal", "")


        path = My.Computer.FileSystem.CombinePath(path, Environment.UserName.ToUpper)
        path = My.Computer.FileSystem.CombinePath(path, sucursal + ".sqlite")

        Return path
    End Function
    ''' <summary>
    ''' Builds home\USERNAME\caja.s3db. lite_caja wraps the same path in a connection string, so
    ''' both must agree.
    ''' </summary>
    Private Function dir_caja()
        Dim path As String

        path = GetSetting("Prendario", "keys", "home", "")


        path = My.Computer.FileSystem.CombinePath(path, Environment.UserName.ToUpper)
        path = My.Computer.FileSystem.CombinePath(path, "caja.s3db")

        Return path
    End Function
    ''' <summary>
    ''' Copies file to the first free name of the form file_yyyy_MM_dd, then file_yyyy_MM_dd_1, _2
    ''' and so on, and logs the outcome to ListBox1.
    ''' </summary>
    Private Sub respalda(ByVal file As String)
        Dim path As String = ""
        Dim numero As String = ""
        ' With two backups already made today, x=0 and x=1 hit existing files and x=2 stops the
        ' loop with the suffix _2.
        For x = 0 To 100000
            If x = 0 Then
                numero = "_" + Now.ToString("yyyy_MM_dd")
            Else
                numero = "_" + Now.ToString("yyyy_MM_dd") + "_" + CStr(x)
            End If

            path = file + numero
            If IO.File.Exists(path) = False Then

                Exit For

            Else

            End If
        Next
        Try
            ' Copy does not overwrite. If the source is missing, or every name up to _100000
            ' already exists, the copy throws and only the failure message is logged.
            IO.File.Copy(file, path)
            ListBox1.Items.Add("respaldado")
        Catch ex As Exception
            ListBox1.Items.Add("No se pudo Respaldar")
        End Try

    End Sub
    ''' <summary>
    ''' Loads the whole queue at once and closes that connection, so the per-row deletes below open
    ''' their own connections on the same file.
    ''' </summary>
    Private Sub procesa()
        Dim t As New DataTable
        Using con As New SQLite.SQLiteConnection(lite_caja())
            Using com As New SQLite.SQLiteCommand("select * from tmp_dinero ", con)
                Using da As New SQLite.SQLiteDataAdapter(com)
                    con.Open()
                    da.Fill(t)
                    con.Close()
                End Using
            End Using
        End Using

        For Each row As DataRow In t.Rows

            ' The match is exact and case-sensitive. An operacion with no Case falls through
            ' without posting anything, and the row is still deleted below.
            Select Case row("operacion")
                Case "NUEVO"

                    procesaNuevo(row)

                Case "REFRENDO"

                    ProcesaRefrendo(row)
                Case "VENTA"

                    procesaVenta(row)
                Case "SOBRANTE"

                    procesaSobrante(row)

                Case "CIERRE DE CAJA"

                    procesaCierre(row)

                Case "DOTACION DE CAJA"

                    procesaDotacion(row)

                Case "INICIO DE CAJA"

                    procesaInicio(row)

                Case "ABONO"

                    procesa_Abono(row)

                Case "GASTO EN EFECTIVO"

                    procesa_gasto(row)

                Case "GASTO"

                    procesa_gasto(row)

                Case "DESCUENTO"

                    procesaDescuento(row)
                Case "REIMPRESION"

                    procesaReimpresion(row)

                Case "DESEMPEÑO"

                    procesaDesempenio(row)

                Case "REMANENTE"

                    procesaRemanente(row)


            End Select
            ' Deleting each row right after its handler means a handler that throws leaves that
            ' row and all later rows in tmp_dinero for the next run.
            Using con2 As New SQLite.SQLiteConnection(lite_caja())
                Using com2 As New SQLite.SQLiteCommand("delete from tmp_dinero where id =@id", con2)
                    com2.Parameters.AddWithValue("@id", row("id"))
                    con2.Open()
                    com2.ExecuteNonQuery()
                    con2.Close()
                End Using
            End Using
            ' Paces posting at one queue row per second.
            System.Threading.Thread.Sleep(1000)

        Next
        ' After the queue is drained, launches the program named in the pren_send setting with the
        ' argument SEND.
        Dim p As New Process
        Dim path As String = GetSetting("prendario", "keys", "pren_send", "")

        p.StartInfo.FileName = path
        p.StartInfo.Arguments = "SEND"

        p.Start()

    End Sub
    ''' <summary>
    ''' Records a remanente payout with capital as abono and debits account 633R. Val yields 0 for
    ''' text that does not start with a number.
    ''' </summary>
    Private Sub procesaRemanente(ByVal r As DataRow)

        ListBox1.Items.Add("Insertando: " + r("operacion").ToString + " " + r("referencia").ToString)
        Dim hora As Date = CDate(r("hora").ToString)
        Dim fecha As Date = CDate(r("fecha").ToString)
        Dim sHora As String = hora.ToString("HH:mm:ss")
        Dim sFecha As String = fecha.ToString("yyyy-MM-dd")
        Dim referencia As String = r("referencia").ToString
        Dim capital As Double = Val(r("capital").ToString)
        Dim dinero As Integer = insert_dinero(0, capital, "COBRO DE REMANENTE", "REMANENTE", r("contrato"), 0, referencia, sHora, sFecha, "NO")
        insert_cuenta("633R", sFecha, sHora, "CARGO", dinero, capital)
    End Sub
    ''' <summary>
    ''' Charges the reprint fee as cargo and splits it into a net part (621R) and a tax part (621),
    ''' both ABONO entries.
    ''' </summary>
    Private Sub procesaReimpresion(ByVal r As DataRow)

        ListBox1.Items.Add("Insertando: " + r("operacion").ToString + " " + r("referencia").ToString)
        Dim hora As Date = CDate(r("hora").ToString)
        Dim fecha As Date = CDate(r("fecha").ToString)
        Dim sHora As String = hora.ToString("HH:mm:ss")
        Dim sFecha As String = fecha.ToString("yyyy-MM-dd")
        Dim referencia As String = r("referencia").ToString

        ' CDbl throws if the iva setting is empty or not numeric, and the row then stays queued.
        Dim iva As Double = CDbl(GetSetting("prendario", "keys", "iva", ""))
        Dim importe As Double = Val(r("capital").ToString)                  'final
        ' The setting is used as a divisor. With a setting of 1.16 and a capital of 116, cantidad
        ' is 100 and iva becomes 16, and the two entries sum back to importe.
        Dim cantidad As Double = importe / iva
        iva = importe - cantidad

        Dim dinero As Integer = insert_dinero(importe, 0, "REIMPRESION", "REIMPRESION", r("contrato"), 0, referencia, sHora, sFecha, "NO")
        insert_cuenta("621R", sFecha, sHora, "ABONO", dinero, cantidad)
        insert_cuenta("621", sFecha, sHora, "ABONO", dinero, iva)

    End Sub
    ''' <summary>
    ''' Pays an expense out of the till, with capital as abono, concepto and operacion taken from
    ''' the row, and contract 0, then debits account 100.
    ''' </summary>
    Private Sub procesa_gasto(ByVal r As DataRow)
        ListBox1.Items.Add("Insertando: " + r("operacion").ToString + " " + r("referencia").ToString)
        Dim hora As Date = CDate(r("hora").ToString)
        Dim fecha As Date = CDate(r("fecha").ToString)

        Dim sHora As String = hora.ToString("HH:mm:ss")
        Dim sFecha As String = fecha.ToString("yyyy-MM-dd")
        Dim referencia As String = r("referencia").ToString

        Dim dinero As Integer = insert_dinero(0, Val(r("capital")), r("concepto"), r("operacion"), 0, 0, referencia, sHora, sFecha, "NO")
        insert_cuenta("100", sFecha, sHora, "CARGO", dinero, Val(r("capital")))

    End Sub
    ''' <summary>
    ''' Takes a capital payment in as cargo and credits account 121 with the same amount.
    ''' </summary>
    Private Sub procesa_Abono(ByVal r As DataRow)

        ListBox1.Items.Add("Insertando: " + r("operacion").ToString + " " + r("referencia").ToString)
        Dim hora As Date = CDate(r("hora").ToString)
        Dim fecha As Date = CDate(r("fecha").ToString)

        Dim sHora As String = hora.ToString("HH:mm:ss")
        Dim sFecha As String = fecha.ToString("yyyy-MM-dd")
        Dim referencia As String = r("referencia").ToString

        Dim dinero As Integer = insert_dinero(r("capital"), 0, "ABONO A CAPITAL", "ABONO", r("contrato"), 0, referencia, sHora, sFecha, "NO")
        insert_cuenta("121", sFecha, sHora, "ABONO", dinero, r("capital"))

    End Sub
    ''' <summary>
    ''' Negates capital, so both the dinero abono and the DESCUENTO CARGO entry carry a negative
    ''' amount. The row's prenda is stored, with doc PRENDA.
    ''' </summary>
    Private Sub procesaDescuento(ByVal r As DataRow)
        ListBox1.Items.Add("Insertando: " + r("operacion").ToString + " " + r("referencia").ToString)
        Dim hora As Date = CDate(r("hora").ToString)
        Dim fecha As Date = CDate(r("fecha").ToString)

        Dim sHora As String = hora.ToString("HH:mm:ss")
        Dim sFecha As String = fecha.ToString("yyyy-MM-dd")
        ' The fresh Guid is never replaced here, so it stays as this dinero row's referencia. The
        ' same holds for the cierre, inicio, dotacion and sobrante handlers.
        Dim referencia As String = Guid.NewGuid.ToString

        Dim dinero As Integer = insert_dinero(0, -Val(r("capital")), r("concepto"), r("operacion"), 0, r("prenda"), referencia, sHora, sFecha, "PRENDA")
        insert_cuenta("DESCUENTO", sFecha, sHora, "CARGO", dinero, -Val(r("capital")))


    End Sub

    ''' <summary>
    ''' Capital goes out as abono and is debited to account 111, which carteras later sums by tipo
    ''' to get the vault balance.
    ''' </summary>
    Private Sub procesaCierre(ByVal r As DataRow)
        ListBox1.Items.Add("Insertando: " + r("operacion").ToString + " " + r("referencia").ToString)
        Dim hora As Date = CDate(r("hora").ToString)
        Dim fecha As Date = CDate(r("fecha").ToString)

        Dim sHora As String = hora.ToString("HH:mm:ss")
        Dim sFecha As String = fecha.ToString("yyyy-MM-dd")
        Dim referencia As String = Guid.NewGuid.ToString

        Dim dinero As Integer = insert_dinero(0, r("capital"), r("concepto"), r("operacion"), 0, 0, referencia, sHora, sFecha, "NO")
        insert_cuenta("111", sFecha, sHora, "CARGO", dinero, r("capital"))
    End Sub
    ''' <summary>
    ''' Writes only the dinero row. No cuentas entry is made for a till opening.
    ''' </summary>
    Private Sub procesaInicio(ByVal r As DataRow)
        ListBox1.Items.Add("Insertando: " + r("operacion").ToString + " " + r("referencia").ToString)
        Dim hora As Date = CDate(r("hora").ToString)
        Dim fecha As Date = CDate(r("fecha").ToString)

        Dim sHora As String = hora.ToString("HH:mm:ss")
        Dim sFecha As String = fecha.ToString("yyyy-MM-dd")
        Dim referencia As String = Guid.NewGuid.ToString

        insert_dinero(r("capital"), 0, r("concepto"), r("operacion"), 0, 0, referencia, sHora, sFecha, "NO")

    End Sub
    ''' <summary>
    ''' Capital comes in as cargo, with a matching ABONO entry on the DOTACION account.
    ''' </summary>
    Private Sub procesaDotacion(ByVal r As DataRow)
        ListBox1.Items.Add("Insertando: " + r("operacion").ToString + " " + r("referencia").ToString)
        Dim hora As Date = CDate(r("hora").ToString)
        Dim fecha As Date = CDate(r("fecha").ToString)

        Dim sHora As String = hora.ToString("HH:mm:ss")
        Dim sFecha As String = fecha.ToString("yyyy-MM-dd")
        Dim referencia As String = Guid.NewGuid.ToString

        Dim dinero As Integer = insert_dinero(r("capital"), 0, r("concepto"), r("operacion"), 0, 0, referencia, sHora, sFecha, "NO")
        insert_cuenta("DOTACION", sFecha, sHora, "ABONO", dinero, r("capital"))
    End Sub
    ''' <summary>
    ''' Records a cash overage as cargo, with a matching ABONO entry on the SOBRANTE account.
    ''' </summary>
    Private Sub procesaSobrante(ByVal r As DataRow)
        ListBox1.Items.Add("Insertando: " + r("operacion").ToString + " " + r("referencia").ToString)
        Dim hora As Date = CDate(r("hora").ToString)
        Dim fecha As Date = CDate(r("fecha").ToString)

        Dim sHora As String = hora.ToString("HH:mm:ss")
        Dim sFecha As String = fecha.ToString("yyyy-MM-dd")
        Dim referencia As String = Guid.NewGuid.ToString

        Dim dinero As Integer = insert_dinero(r("capital"), 0, r("concepto"), r("operacion"), 0, 0, referencia, sHora, sFecha, "NO")
        insert_cuenta("SOBRANTE", sFecha, sHora, "ABONO", dinero, r("capital"))
    End Sub
    ''' <summary>
    ''' Records a sale of a pledged item as one cargo equal to the sum of eight amount columns, then
    ''' credits each column to its own account.
    ''' </summary>
    Private Sub procesaVenta(ByVal r As DataRow)
        ListBox1.Items.Add("Insertando: " + r("operacion").ToString + " " + r("referencia").ToString)
        Dim hora As Date = CDate(r("hora").ToString)
        Dim fecha As Date = CDate(r("fecha").ToString)

        Dim sHora As String = hora.ToString("HH:mm:ss")
        Dim sFecha As String = fecha.ToString("yyyy-MM-dd")
        Dim referencia As String = Guid.NewGuid.ToString
        Dim total As Double = 0
        ' Relies on late binding to add the column values, so every one of the eight must be
        ' numeric. A null column throws before anything is posted.
        total = r("capital") + r("interes") + r("almacenaje") + _
        r("int_mor") + r("alm_mor") + r("comision") + r("iva") + r("red")
        Dim dinero As Integer = insert_dinero(total, 0, r("concepto"), r("operacion"), r("contrato"), r("prenda"), referencia, sHora, sFecha, "PRENDA")


        ' insert_dinero found the row through its Guid, and this update then swaps the referencia
        ' for the prenda id.
        Using con As New Npgsql.NpgsqlConnection(driver())
            Using com As New Npgsql.NpgsqlCommand
                com.Connection = con
                com.CommandText = "update dinero set referencia = @refx where id = @id"
                com.Parameters.AddWithValue("@refx", r("prenda").ToString)
                com.Parameters.AddWithValue("@id", dinero)
                con.Open()
                com.ExecuteNonQuery()
                con.Close()

            End Using
        End Using

        ' The eight ABONO entries together equal total and share the dinero id as their doc.
        insert_cuenta("121", sFecha, sHora, "ABONO", dinero, r("capital"))
        insert_cuenta("633", sFecha, sHora, "ABONO", dinero, r("interes"))
        insert_cuenta("633A", sFecha, sHora, "ABONO", dinero, r("almacenaje"))
        insert_cuenta("633X", sFecha, sHora, "ABONO", dinero, r("int_mor"))
        insert_cuenta("633AX", sFecha, sHora, "ABONO", dinero, r("alm_mor"))
        insert_cuenta("633C", sFecha, sHora, "ABONO", dinero, r("comision"))
        insert_cuenta("621", sFecha, sHora, "ABONO", dinero, r("iva"))
        insert_cuenta("633R", sFecha, sHora, "ABONO", dinero, r("red"))

    End Sub
    ''' <summary>
    ''' Same shape as procesaVenta, but it adds penalizacion instead of comision, uses the 632
    ''' series and REDONDEO, tags doc CONTRATO, and sets referencia to the contract number.
    ''' </summary>
    Private Sub procesaDesempenio(ByVal r As DataRow)
        ListBox1.Items.Add("Insertando: " + r("operacion").ToString + " " + r("referencia").ToString)
        Dim hora As Date = CDate(r("hora").ToString)
        Dim fecha As Date = CDate(r("fecha").ToString)

        Dim sHora As String = hora.ToString("HH:mm:ss")
        Dim sFecha As String = fecha.ToString("yyyy-MM-dd")
        Dim referencia As String = Guid.NewGuid.ToString
        Dim total As Double = 0
        total = r("capital") + r("interes") + r("almacenaje") + _
        r("int_mor") + r("alm_mor") + r("penalizacion") + r("iva") + r("red")
        Dim dinero As Integer = insert_dinero(total, 0, r("concepto"), r("operacion"), r("contrato"), r("prenda"), referencia, sHora, sFecha, "CONTRATO")

        Using con As New Npgsql.NpgsqlConnection(driver())
            Using com As New Npgsql.NpgsqlCommand
                com.Connection = con
                com.CommandText = "update dinero set referencia = @refx where id = @id"
                com.Parameters.AddWithValue("@refx", r("contrato").ToString)
                com.Parameters.AddWithValue("@id", dinero)
                con.Open()
                com.ExecuteNonQuery()
                con.Close()

            End Using
        End Using

        insert_cuenta("121", sFecha, sHora, "ABONO", dinero, r("capital"))
        insert_cuenta("632", sFecha, sHora, "ABONO", dinero, r("interes"))
        insert_cuenta("632A", sFecha, sHora, "ABONO", dinero, r("almacenaje"))
        insert_cuenta("632X", sFecha, sHora, "ABONO", dinero, r("int_mor"))
        insert_cuenta("632AX", sFecha, sHora, "ABONO", dinero, r("alm_mor"))
        insert_cuenta("632PX", sFecha, sHora, "ABONO", dinero, r("penalizacion"))
        insert_cuenta("621", sFecha, sHora, "ABONO", dinero, r("iva"))
        insert_cuenta("REDONDEO", sFecha, sHora, "ABONO", dinero, r("red"))

    End Sub
    ''' <summary>
    ''' A new loan pays capital out as abono and debits account 121. It then rewrites the referencia
    ''' and marks the contract ACTIVO.
    ''' </summary>
    Private Sub procesaNuevo(ByVal r As DataRow)
        ListBox1.Items.Add("Insertando: " + r("operacion").ToString + " " + r("referencia").ToString)
        Dim hora As Date = CDate(r("hora").ToString)
        Dim fecha As Date = CDate(r("fecha").ToString)

        Dim sHora As String = hora.ToString("HH:mm:ss")
        Dim sFecha As String = fecha.ToString("yyyy-MM-dd")
        Dim referencia As String = Guid.NewGuid.ToString
        Dim dinero As Integer = insert_dinero(0, r("capital"), r("concepto"), r("operacion"), r("contrato"), 0, referencia, sHora, sFecha, "CONTRATO")

        insert_cuenta("121", sFecha, sHora, "CARGO", dinero, r("capital"))

        Using con As New Npgsql.NpgsqlConnection(driver())
            Using com As New Npgsql.NpgsqlCommand
                com.Connection = con
                com.CommandText = "update dinero set referencia = @refx where id = @id"
                ' Here the replacement referencia is the queue row's own referencia, unlike the
                ' other handlers.
                com.Parameters.AddWithValue("@refx", r("referencia").ToString)
                com.Parameters.AddWithValue("@id", dinero)
                con.Open()
                com.ExecuteNonQuery()
                con.Close()


                ' Reuses the same command. The earlier @refx and @id parameters stay attached, but
                ' this statement references only @cont.
                com.CommandText = "update contratos set estatus ='ACTIVO' WHERE contrato =@cont"
                com.Parameters.AddWithValue("@cont", r("contrato"))
                con.Open()
                com.ExecuteNonQuery()
                con.Close()
            End Using
        End Using

    End Sub
    ''' <summary>
    ''' A renewal takes in the summed charges as cargo with prenda 0, sets referencia to the
    ''' contract number, and credits the 631 series accounts plus 121, 621 and REDONDEO.
    ''' </summary>
    Private Sub ProcesaRefrendo(ByVal r As DataRow)
        ListBox1.Items.Add("Insertando: " + r("operacion").ToString + " " + r("referencia").ToString)

        Dim hora As Date = CDate(r("hora").ToString)
        Dim fecha As Date = CDate(r("fecha").ToString)

        Dim sHora As String = hora.ToString("HH:mm:ss")
        Dim sFecha As String = fecha.ToString("yyyy-MM-dd")
        Dim referencia As String = Guid.NewGuid.ToString
        Dim total As Double = 0
        total = r("capital") + r("interes") + r("almacenaje") + _
        r("int_mor") + r("alm_mor") + r("penalizacion") + r("iva") + r("red")
        Dim dinero As Integer = insert_dinero(total, 0, r("concepto"), r("operacion"), r("contrato"), 0, referencia, sHora, sFecha, "CONTRATO")


        Using con As New Npgsql.NpgsqlConnection(driver())
            Using com As New Npgsql.NpgsqlCommand
                com.Connection = con
                com.CommandText = "update dinero set referencia = @refx where id = @id"
                com.Parameters.AddWithValue("@refx", r("contrato").ToString)
                com.Parameters.AddWithValue("@id", dinero)
                con.Open()
                com.ExecuteNonQuery()
                con.Close()
            End Using
        End Using

        insert_cuenta("121", sFecha, sHora, "ABONO", dinero, r("capital"))
        insert_cuenta("621", sFecha, sHora, "ABONO", dinero, r("iva"))
        insert_cuenta("631", sFecha, sHora, "ABONO", dinero, r("interes"))
        insert_cuenta("631A", sFecha, sHora, "ABONO", dinero, r("almacenaje"))
        insert_cuenta("631X", sFecha, sHora, "ABONO", dinero, r("int_mor"))
        insert_cuenta("631AX", sFecha, sHora, "ABONO", dinero, r("alm_mor"))
        insert_cuenta("631PX", sFecha, sHora, "ABONO", dinero, r("penalizacion"))
        insert_cuenta("REDONDEO", sFecha, sHora, "ABONO", dinero, r("red"))

    End Sub
    ''' <summary>
    ''' Inserts one ledger entry. Callers pass the dinero id as refx, which becomes its text form in
    ''' the doc column. Each call opens its own connection, so a failure partway leaves the earlier
    ''' entries of the same movement already written.
    ''' </summary>
    Private Sub insert_cuenta(ByVal cuenta As String, _
                              ByVal fecha As String, _
                              ByVal hora As String, _
                              ByVal tipo As String, _
                              ByVal refx As String, _
                              ByVal importe As Double)
        Using con As New Npgsql.NpgsqlConnection(driver())
            Using com As New Npgsql.NpgsqlCommand
                com.Connection = con
                com.CommandText = "insert into cuentas (cuenta,fecha,hora,tipo,doc,importe) values(@cuenta,@fecha,@hora,@tipo,@refx,@importe)"
                com.Parameters.AddWithValue("@cuenta", cuenta)
                com.Parameters.AddWithValue("@fecha", fecha)
                com.Parameters.AddWithValue("@hora", hora)
                com.Parameters.AddWithValue("@tipo", tipo)
                com.Parameters.AddWithValue("@refx", refx)
                com.Parameters.AddWithValue("@importe", importe)
                con.Open()
                com.ExecuteNonQuery()
                con.Close()
            End Using
        End Using
    End Sub


    ''' <summary>
    ''' Inserts one dinero row stamped with the Windows user name in upper case and returns its id.
    ''' The hora text is cast to time with whole seconds on the server.
    ''' </summary>
    Private Function insert_dinero(ByVal cargo As Double, ByVal abono As Double, ByVal concepto As String, _
                                   ByVal operacion As String, ByVal contrato As Integer, ByVal prenda As Integer, _
                                   ByVal refx As String, ByVal hora As String, ByVal fecha As String, ByVal doc As String) As Integer

        Dim id As Integer = 0
        Using conn As New Npgsql.NpgsqlConnection(driver())
            Using comand As New Npgsql.NpgsqlCommand("insert into dinero (cargo,abono,usuario,fecha,concepto,operacion,contrato,prenda,referencia,hora,doc) values(@cargo,@abono,@usuario,@fecha,@concepto,@operacion,@cont,@prenda,@ref,@hora::time(0),@doc)", conn)
                comand.Parameters.AddWithValue("@cargo", cargo)
                comand.Parameters.AddWithValue("@abono", abono)
                comand.Parameters.AddWithValue("@usuario", Environment.UserName.ToUpper)
                comand.Parameters.AddWithValue("@fecha", fecha)
                comand.Parameters.AddWithValue("@concepto", concepto)
                comand.Parameters.AddWithValue("@operacion", operacion)
                comand.Parameters.AddWithValue("@cont", contrato)
                comand.Parameters.AddWithValue("@prenda", prenda)
                comand.Parameters.AddWithValue("@ref", refx)
                comand.Parameters.AddWithValue("@hora", hora)
                comand.Parameters.AddWithValue("@doc", doc)
                conn.Open()
                comand.ExecuteNonQuery()
                conn.Close()

                ' The new row is found again by referencia. Where refx is already in dinero, max(id)
                ' picks the newest row, this one. Most handlers pass a fresh Guid, and the later
                ' update replaces it.
                comand.CommandText = "select max(id) from dinero where referencia = @ref"
                conn.Open()
                id = comand.ExecuteScalar
                conn.Close()
            End Using
        End Using
        Return id

    End Function

    ''' <summary>
    ''' Builds the PostgreSQL connection string. The database name and user are fixed, while the
    ''' host and password come from the registry.
    ''' </summary>
    Public Function driver() As String

        Dim ConStr As New Npgsql.NpgsqlConnectionStringBuilder
        ConStr.Database = "dorronor"
        ConStr.Host = GetSetting("Prendario", "Keys", "server", "")
        ConStr.Password = GetSetting("Prendario", "Keys", "password", "")
        ConStr.UserName = "postgres"
        ' The Npgsql Timeout is in seconds, so a connection attempt may wait up to 1000 seconds.
        ConStr.Timeout = 1000

        Return ConStr.ConnectionString
    End Function
    ''' <summary>
    ''' Returns a SQLite connection string for the same caja.s3db path that dir_caja builds.
    ''' </summary>
    Public Function lite_caja() As String

        Dim path As String

        path = GetSetting("Prendario", "keys", "home", "")


        path = My.Computer.FileSystem.CombinePath(path, Environment.UserName.ToUpper)
        path = My.Computer.FileSystem.CombinePath(path, "caja.s3db")

        Dim conStr As String = "Data Source=" + path + ";"

        Return conStr

    End Function
    ''' <summary>
    ''' Returns a SQLite connection string for the same branch file that dir_sucursal builds.
    ''' </summary>
    Public Function lite_SUC() As String

        Dim path As String

        path = GetSetting("Prendario", "keys", "home", "")
        Dim sucursal As String = GetSetting("prendario", "keys", "sucursal", "")


        path = My.Computer.FileSystem.CombinePath(path, Environment.UserName.ToUpper)
        path = My.Computer.FileSystem.CombinePath(path, sucursal + ".sqlite")

        Dim conStr As String = "Data Source=" + path + ";"

        Return conStr

    End Function
    ''' <summary>
    ''' Refreshes the branch SQLite file from the FTP server, writes today's portfolio totals into
    ''' it through carteras, and uploads it back.
    ''' </summary>
    Private Sub CreaLite()


        Dim sucursal As String = GetSetting("prendario", "keys", "sucursal", "")
        Dim intentos As Integer = 0

        ' A failed download returns at once, with no upload, so only backup failures reach the retry
        ' count. After ten retries, eleven attempts in all, the method returns without uploading.
        While (1 = 1)
            Try
                ' Backs up the current branch file before the download overwrites it.
                respalda(dir_sucursal)
                Try
                    My.Computer.Network.DownloadFile("ftp://ftp.example/public_html/reports_ml/" + sucursal + ".sqlite", _
                                                                                                              dir_sucursal(), _
                                                                                                              "ftpuser", GetSetting("prendario", "keys", "ftp_password", ""), _
                                                                                                              True, 1000000, True)
                Catch ex As Exception
                    Exit Sub
                End Try


                ' Backs up the downloaded copy as well, which takes the next free suffix. If the
                ' first backup took _yyyy_MM_dd, this one takes _yyyy_MM_dd_1.
                respalda(dir_sucursal)
                Exit While
            Catch ex As Exception
                If intentos < 10 Then
                    intentos = intentos + 1
                Else
                    Exit Sub
                End If

            End Try
        End While

        ' Errors from carteras are swallowed, so the upload still runs with whatever the file then
        ' holds.
        Try
            carteras()
        Catch ex As Exception

        End Try
        My.Computer.Network.UploadFile(dir_sucursal(), "ftp://ftp.example/public_html/reports_ml/" + sucursal + ".sqlite", "ftpuser", GetSetting("prendario", "keys", "ftp_password", ""), True, 2)

    End Sub
    ''' <summary>
    ''' Sums loan principal per prendas estatus, adds a BOVEDA row holding the vault balance from
    ''' account 111, and replaces today's rows in the branch carteras table with these totals.
    ''' </summary>
    Private Sub carteras()
        Dim t As New DataTable
        Using con As New Npgsql.NpgsqlConnection(driver())
            Using com As New Npgsql.NpgsqlCommand("select sum(prestamo) as suma,estatus from prendas group by estatus", con)
                Using da As New Npgsql.NpgsqlDataAdapter(com)
                    con.Open()
                    da.Fill(t)
                    con.Close()
                End Using
            End Using
        End Using

        Dim tb As New DataTable

        Using con As New Npgsql.NpgsqlConnection(driver())
            Using da As New Npgsql.NpgsqlDataAdapter("select sum(importe) as suma, tipo from cuentas where cuenta = '111' group by tipo order by tipo desc", con)
                con.Open()
                da.Fill(tb)
                con.Close()
            End Using
        End Using

        Dim cargo As Double

        Dim abono As Double

        ' Grouping by tipo gives at most one row per tipo. A tipo of CARGO sets cargo, and any
        ' other tipo sets abono. A tipo that is absent leaves its variable at 0.
        For Each row As DataRow In tb.Rows
            If row("tipo") = "CARGO" Then
                cargo = row("suma")
            Else
                abono = row("suma")
            End If
        Next

        ' With 5000 in CARGO and 1200 in ABONO on account 111, the BOVEDA row gets 3800.
        Dim boveda As Double = cargo - abono
        Dim nr As DataRow = t.NewRow
        nr("suma") = boveda
        nr("estatus") = "BOVEDA"
        t.Rows.Add(nr)

        Using con As New SQLiteConnection(lite_SUC)
            ' Clearing today's rows first means a second run on the same day replaces the totals
            ' instead of duplicating them.
            Using com As New SQLite.SQLiteCommand("delete from carteras where fecha = @fecha", con)
                com.Parameters.AddWithValue("@fecha", Now.ToString("yyyy-MM-dd"))
                con.Open()
                com.ExecuteNonQuery()
                con.Close()
            End Using


            Using com As New SQLite.SQLiteCommand("insert into carteras(nombre,importe,fecha) values(@nombre,@importe,@fecha)", con)
                For Each ro As DataRow In t.Rows
                    com.Parameters.Clear()
                    com.Parameters.AddWithValue("@nombre", ro("estatus").ToString)
                    ' The sum is stored as its text form.
                    com.Parameters.AddWithValue("@importe", ro("suma").ToString)
                    com.Parameters.AddWithValue("@fecha", Now.ToString("yyyy-MM-dd"))
                    con.Open()
                    com.ExecuteNonQuery()

                    con.Close()
                    ListBox1.Items.Add(ro("estatus").ToString)

                Next
            End Using

        End Using
    End Sub


End Class
