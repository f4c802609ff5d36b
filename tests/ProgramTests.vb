Imports System.IO
Imports Xunit

' Starts the built programs as the README does, each on a HOME, USER, settings, till file and
' database that the test makes, and reads back what they wrote.
Public Class ProgramTests
    Implements IDisposable

    ''' <summary>
    ''' Climbs from the test assembly's folder to the first folder that holds
    ''' src/prendarioprocmov.vbproj; every program, script and stub path is built from it.
    ''' </summary>
    Private Shared ReadOnly Root As String = FindRoot()
    ''' <summary>
    ''' Each test instance gets a fresh folder under the temp path, used as HOME, as the working
    ''' directory of every command and as the place of the till file, backups and send log.
    ''' </summary>
    Private ReadOnly Home As String = Path.Combine(Path.GetTempPath(), "prendario-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly Caja As String = Path.Combine(Home, "CAJA", "caja.s3db")
    ''' <summary>
    ''' The backup the programs are expected to make is the till's path plus an underscore and the
    ''' date of the day the test instance was built; a second backup on that day gets a further
    ''' "_1".
    ''' </summary>
    Private ReadOnly Backup As String = Caja & "_" & Now.ToString("yyyy_MM_dd")
    Private ReadOnly SendLog As String = Path.Combine(Home, "pren_send.log")
    Private Database As String
    Private Program As String

    Private Shared Function FindRoot() As String
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(dir, "src", "prendarioprocmov.vbproj"))
            ' The trailing slash is trimmed first, since GetDirectoryName of "a/b/" gives "a/b"
            ' and the loop would not climb.
            dir = Path.GetDirectoryName(dir.TrimEnd("/"c))
        Loop
        Return dir
    End Function

    ' Makes the program's database from src/schema.sql (with contract 7 pending), its settings from
    ' src/values.xml with pren_send pointing at the stand-in, and a caja.s3db from src/caja.sql
    ' holding the given rows.
    Private Sub Prepare(kind As String, ParamArray rows() As String)
        ' "console" runs the Console build; any other kind runs the Debug build. Both are net48
        ' executables and are started under mono.
        Program = Path.Combine(Root, "src", "bin", If(kind = "console", "Console", "Debug"), "net48", "prendarioprocmov.exe")
        Database = If(kind = "console", "senet", "dorronor")
        Directory.CreateDirectory(Path.GetDirectoryName(Caja))
        ' Dropping and re-creating the database on every Prepare means rows posted by an earlier
        ' test never show up in a later one.
        Run("psql", "-h", "127.0.0.1", "-U", "postgres", "-q", "-c", "drop database if exists " & Database, "-c", "create database " & Database)
        ' Contract 7 starts with estatus NUEVO, so the posting test can check that it turns
        ' ACTIVO.
        Psql(File.ReadAllText(Path.Combine(Root, "src", "schema.sql")) & "insert into contratos values (7, 'NUEVO');")
        Dim settings As String = Path.Combine(Home, ".mono/registry/CurrentUser/software/vb and vba program settings/prendario/keys")
        Directory.CreateDirectory(settings)
        ' The order of the Replace calls matters: with /home/caja/pren_send replaced first, the
        ' sending program points into the stubs folder; reversed, it would become HOME/pren_send
        ' and the log check would fail.
        File.WriteAllText(Path.Combine(settings, "values.xml"), File.ReadAllText(Path.Combine(Root, "src", "values.xml")) _
            .Replace("/home/caja/pren_send", Path.Combine(Root, "stubs", "pren_send")).Replace("/home/caja", Home))
        ' The till schema and the test's insert rows go through one sqlite3 call, so the rows land
        ' in tables that caja.sql has just made.
        Lite(Caja, File.ReadAllText(Path.Combine(Root, "src", "caja.sql")) & String.Concat(rows))
    End Sub

    ' One tmp_dinero row of 2026-12-14, its concepto the same as its operacion.
    Private Shared Function Row(operacion As String, referencia As String, contrato As Integer, prenda As Integer, capital As Double,
                                Optional interes As Double = 0, Optional iva As Double = 0, Optional hora As String = "10:30:00") As String
        ' The invariant culture keeps decimals such as 9.6 written with a point whatever the
        ' machine's culture is. A bad hora such as "x" is passed through unchanged.
        Return String.Format(Globalization.CultureInfo.InvariantCulture,
            "insert into tmp_dinero (operacion, referencia, fecha, hora, concepto, contrato, prenda, capital, interes, iva) " &
            "values ('{0}', '{1}', '2026-12-14', '{2}', '{0}', {3}, {4}, {5}, {6}, {7});", operacion, referencia, hora, contrato, prenda, capital, interes, iva)
    End Function

    ' Runs a command with the test's HOME and USER and returns what it printed; it must end within
    ' two minutes.
    Private Function Run(exe As String, ParamArray args() As String) As String
        ' Every argument is wrapped in double quotes and the quoted arguments are joined with
        ' spaces into a single command line.
        Dim info As New ProcessStartInfo(exe, String.Join(" ", args.Select(Function(a) """" & a & """"))) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .StandardOutputEncoding = Text.Encoding.UTF8, .WorkingDirectory = Home}
        info.EnvironmentVariables("HOME") = Home
        info.EnvironmentVariables("USER") = "caja"
        Using p As Process = Process.Start(info)
            ' Output is read asynchronously before waiting, so a child that fills the stdout pipe
            ' cannot block while the test waits for it to exit.
            Dim output As Task(Of String) = p.StandardOutput.ReadToEndAsync()
            Dim ended As Boolean = p.WaitForExit(120000)
            ' A process still running after the timeout is killed before the assertion fails, so
            ' it does not outlive the test.
            If Not ended Then p.Kill()
            Assert.True(ended, exe & " " & info.Arguments & " did not end by itself")
            Return output.Result.Trim()
        End Using
    End Function

    Private Sub Start()
        Run("mono", Program)
    End Sub

    Private Function Psql(sql As String) As String
        ' With -A, -t and -q, psql prints only bare values, one row per line with columns joined
        ' by "|", which the tests compare as strings.
        Return Run("psql", "-h", "127.0.0.1", "-U", "postgres", "-d", Database, "-Atq", "-f", Script(sql))
    End Function

    Private Function Lite(file As String, sql As String) As String
        ' The .read command lets one call run a script of several statements.
        Return Run("sqlite3", file, ".read " & Script(sql))
    End Function

    ' The number of rows still pending in a till file.
    Private Function Pending(file As String) As String
        Return Lite(file, "select count(*) from tmp_dinero;")
    End Function

    Private Function Script(sql As String) As String
        ' Every call overwrites the same script.sql in HOME, which works because Run waits for
        ' each command to end before the next script is written.
        Dim file As String = Path.Combine(Home, "script.sql")
        IO.File.WriteAllText(file, sql)
        Return file
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Removing HOME removes the till, its backups and the send log; the database is left in
        ' place until the next Prepare drops it.
        Directory.Delete(Home, True)
    End Sub

    <Theory, InlineData("console"), InlineData("form")>
    Public Sub BacksUpTheTillBeforePostingAndNextTimeTakesTheNextName(kind As String)
        Prepare(kind, Row("GASTO", "G1", 0, 0, 30))
        Start()
        ' The first run copies the till before posting, so the backup still holds the GASTO row
        ' while the till itself is empty.
        Assert.Equal("1", Pending(Backup))
        Assert.Equal("0", Pending(Caja))

        Start()
        ' On the second run the till is already empty and the dated name is taken, so the new,
        ' empty backup gets "_1" and the first backup keeps its single row.
        Assert.Equal("0", Pending(Backup & "_1"))
        Assert.Equal("1", Pending(Backup))
    End Sub

    <Theory, InlineData("console"), InlineData("form")>
    Public Sub PostsEveryKindByItsOperacionAndEmptiesTheTill(kind As String)
        Prepare(kind,
            Row("NUEVO", "N1", 7, 0, 1000),
            Row("REFRENDO", "x", 7, 0, 300, 100, 16),
            Row("VENTA", "x", 0, 33, 500, 50, 8),
            Row("SOBRANTE", "x", 0, 0, 20),
            Row("CIERRE DE CAJA", "x", 0, 0, 3000),
            Row("DOTACION DE CAJA", "x", 0, 0, 2000),
            Row("INICIO DE CAJA", "x", 0, 0, 1500),
            Row("ABONO", "7", 7, 0, 200),
            Row("GASTO EN EFECTIVO", "G1", 0, 0, 30),
            Row("GASTO", "G2", 0, 0, 40),
            Row("DESCUENTO", "x", 0, 33, 50),
            Row("REIMPRESION", "R1", 7, 0, 116),
            Row("DESEMPEÑO", "x", 7, 34, 1000, 60, 9.6),
            Row("REMANENTE", "M1", 7, 0, 70))
        ' In the expected lines, each cargo is the sum of the row's non-zero ledger lines:
        ' REFRENDO 300 + 100 + 16 = 416, VENTA 500 + 50 + 8 = 558, DESEMPEÑO 1000 + 60 + 9.60 =
        ' 1069.60. The count also includes zero lines, and INICIO DE CAJA has none at all, shown
        ' as 0 with an empty list.
        Start()

        ' Each money row: cargo, abono, referencia (- for a GUID), prenda, its number of ledger lines
        ' and those that are not zero. ABONO's referencia is already REFRENDO's.
        Assert.Equal(String.Join(vbLf,
            "NUEVO 0.00 1000.00 N1 0 1: 121 CARGO 1000.00",
            "REFRENDO 416.00 0.00 7 0 8: 121 ABONO 300.00, 621 ABONO 16.00, 631 ABONO 100.00",
            "VENTA 558.00 0.00 33 33 8: 121 ABONO 500.00, 621 ABONO 8.00, 633 ABONO 50.00",
            "SOBRANTE 20.00 0.00 - 0 1: SOBRANTE ABONO 20.00",
            "CIERRE DE CAJA 0.00 3000.00 - 0 1: 111 CARGO 3000.00",
            "DOTACION DE CAJA 2000.00 0.00 - 0 1: DOTACION ABONO 2000.00",
            "INICIO DE CAJA 1500.00 0.00 - 0 0: ",
            "ABONO 200.00 0.00 7 0 1: 121 ABONO 200.00",
            "GASTO EN EFECTIVO 0.00 30.00 G1 0 1: 100 CARGO 30.00",
            "GASTO 0.00 40.00 G2 0 1: 100 CARGO 40.00",
            "DESCUENTO 0.00 -50.00 - 33 1: DESCUENTO CARGO -50.00",
            "REIMPRESION 116.00 0.00 R1 0 2: 621 ABONO 16.00, 621R ABONO 100.00",
            "DESEMPEÑO 1069.60 0.00 7 34 8: 121 ABONO 1000.00, 621 ABONO 9.60, 632 ABONO 60.00",
            "REMANENTE 0.00 70.00 M1 0 1: 633R CARGO 70.00"),
            Psql("select d.operacion || ' ' || d.cargo || ' ' || d.abono || ' ' || case when length(d.referencia) = 36 then '-' else d.referencia end " &
                 "|| ' ' || d.prenda || ' ' || count(c.cuenta) || ': ' || coalesce(string_agg(c.cuenta || ' ' || c.tipo || ' ' || c.importe, ', ' order by c.cuenta) filter (where c.importe <> 0), '') " &
                 "from dinero d left join cuentas c on c.doc = d.id::text group by d.id order by d.id;"))
        ' Since distinct leaves one line, every money row and every ledger line joined to it
        ' carries user CAJA and the till row's date and hour.
        Assert.Equal("CAJA 2026-12-14 10:30:00 2026-12-14 10:30:00",
            Psql("select distinct usuario || ' ' || d.fecha || ' ' || d.hora || ' ' || c.fecha || ' ' || c.hora from dinero d join cuentas c on c.doc = d.id::text;"))
        Assert.Equal("ACTIVO", Psql("select estatus from contratos where contrato = 7;"))
        Assert.Equal("0", Pending(Caja))
    End Sub

    <Theory, InlineData("console"), InlineData("form")>
    Public Sub StartsTheSendingProgramWithSend(kind As String)
        Prepare(kind)
        Start()
        ' The pren_send program is found through the rewritten settings, and it logs the arguments
        ' it was started with.
        Assert.Equal("pren_send started with: SEND", File.ReadAllText(SendLog).Trim())
    End Sub

    <Theory, InlineData("console"), InlineData("form")>
    Public Sub DeletesARowOfAnUnknownOperacionUnposted(kind As String)
        Prepare(kind, Row("OTRA", "O1", 0, 0, 5))
        Start()
        Assert.Equal("0", Pending(Caja))
        ' The unknown row leaves the till but adds nothing to dinero.
        Assert.Equal("0", Psql("select count(*) from dinero;"))
    End Sub

    <Theory, InlineData("console"), InlineData("form")>
    Public Sub AFailingRowStopsTheRunLeavingItAndLaterRowsPending(kind As String)
        ' The "x" hour makes G2 fail to post, while G1 before it has already been posted.
        Prepare(kind, Row("GASTO", "G1", 0, 0, 30), Row("GASTO", "G2", 0, 0, 40, hora:="x"), Row("GASTO", "G3", 0, 0, 50))
        Start()
        Assert.Equal("G1", Psql("select referencia from dinero;"))
        ' Ordering by id shows the failing row and the row after it both left in the till, in
        ' their original order.
        Assert.Equal("G2" & vbLf & "G3", Lite(Caja, "select referencia from tmp_dinero order by id;"))
        ' The missing log shows that pren_send is not started once a row has failed.
        Assert.False(File.Exists(SendLog))
    End Sub
End Class
