Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The tests share one local MySQL database, the ini file beside the test assembly, the named mutex
''' and the server's global sql_mode, so they run one at a time.
''' </summary>
Public Class CyreRiaTests
    Shared Sub New()
        ' Runs before any test, so every NacitatZIni call reads the ini next to the built tests,
        ' and erro writes its logs to the temp folder.
        strCestaIni = Path.GetDirectoryName(GetType(CyreRiaTests).Assembly.Location) & "/"
        strCestaLog = Path.GetTempPath()
    End Sub

    Private Shared Function Db(ByVal sql As String, ParamArray values() As Object) As Object
        Using con As New MySqlConnection("Database=obmemex;Data Source=127.0.0.1;User Id=obmemex;Password=obmemex;")
            con.Open()
            Dim cmd As New MySqlCommand(sql, con)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>Mono's named mutexes live in one process: the tests' forms let go of theirs.</summary>
    Private Shared Sub CloseMutex(ByVal frm As FrmDefault)
        ' Disposing the form's private mutex frees the name, so the next form's Load creates it
        ' anew instead of exiting.
        CType(GetType(FrmDefault).GetField("appMutex", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(frm), IDisposable).Dispose()
    End Sub

    Private Shared Sub Click(ByVal button As Button)
        ' OnClick is protected, so reflection raises the Click handlers directly, with no need to
        ' show the form.
        GetType(Button).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(button, {EventArgs.Empty})
    End Sub

    ''' <summary>Clicks the button and returns the text of the message box it shows, closing the box.</summary>
    Private Shared Function ClickAndReadMessage(ByVal button As Button) As String
        Dim text As String = Nothing
        ' MsgBox blocks inside its own message loop, which still runs this timer; each 200 ms tick
        ' reads the private text of any open message box and closes it, which lets Click return.
        Dim tmr As New Timer With {.Interval = 200}
        AddHandler tmr.Tick, Sub()
                                 For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                     If f.GetType().Name = "MessageBoxForm" Then
                                         text = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)
                                         f.Close()
                                     End If
                                 Next
                             End Sub
        tmr.Start()
        Click(button)
        ' Stopped here so the timer cannot close boxes in later tests.
        tmr.Dispose()
        Return text
    End Function

    <Fact>
    Public Sub StartFillsTheSettingsAndStampsTheMarker()
        ' Blanking the marker first means the check at the end proves that Load wrote it.
        Db("UPDATE settings SET Hodnota='' WHERE DruhNastavenia='Lk'")
        Using frm As New FrmDefault
            ' Show raises Load, which reads the ini and stamps the marker at once because the IP
            ' is 127.0.0.1.
            frm.Show()
            Assert.Equal({"obmemex", "obmemex", "obmemex", "127.0.0.1"}, {frm.TextDatabase.Text, frm.TextPrMeno.Text, frm.TextPrHeslo.Text, frm.TextIp.Text})
            CloseMutex(frm)
        End Using
        Assert.NotEqual("", Db("SELECT Hodnota FROM settings WHERE DruhNastavenia='Lk'"))
    End Sub

    <Fact>
    Public Sub ASecondStartExits()
        ' While the test holds the name, Load's mutex call does not create it, so Load calls
        ' Application.Exit and Run returns; if that fails, the guard closes the form after 15
        ' seconds and marks the test failed.
        Using running As New Threading.Mutex(False, "MutexCyreRia")
            Dim frm As New FrmDefault
            Dim stillOpen As Boolean = False
            Dim guard As New Timer With {.Interval = 15000}
            AddHandler guard.Tick, Sub()
                                       stillOpen = True
                                       frm.Close()
                                   End Sub
            guard.Start()
            Try
                Application.Run(frm)
            Catch ex As ObjectDisposedException
            End Try
            guard.Dispose()
            Application.DoEvents()
            CloseMutex(frm)
            Assert.False(stillOpen)
            Assert.True(frm.IsDisposed)
        End Using
    End Sub

    <Fact>
    Public Sub NacitajNastavenieDtbReadsTheMachines()
        Db("DELETE FROM machines")
        ' The assertion expects the rows in the order they were inserted.
        Db("INSERT INTO machines (DeviceName, IP, Port) VALUES (@p0, @p1, @p2), (@p3, @p1, @p2)", "Vchod", "127.0.0.1", "4370", "Sklad")
        Using frm As New FrmDefault
            ' The ini values fill the strDtb globals before the query runs.
            frm.NacitajNastavenieIni()
            frm.NacitajNastavenieDtb()
            Dim tab As DataTable = GetType(FrmDefault).GetField("tabMachines", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(frm)
            Assert.Equal({"Vchod", "Sklad"}, tab.Rows.Cast(Of DataRow).Select(Function(r) r("DeviceName")).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub GetMaxReadsTheMaximumUnderStrictGrouping()
        Db("DELETE FROM machines")
        Db("INSERT INTO machines (MachineNo) VALUES (3), (7)")
        ' New connections take their session mode from the global one, so pools are cleared after
        ' the change and again after the old mode is restored in Finally.
        Dim mode As String = Db("SELECT @@GLOBAL.sql_mode")
        Process.Start("mysql", "-e ""SET GLOBAL sql_mode='ONLY_FULL_GROUP_BY'""").WaitForExit()
        MySqlConnection.ClearAllPools()
        Try
            Using frm As New FrmDefault
                frm.NacitajNastavenieIni()
                Assert.Equal(7L, GetMax("machines", "MachineNo"))
            End Using
        Finally
            Process.Start("mysql", "-e ""SET GLOBAL sql_mode='" & mode & "'""").WaitForExit()
            MySqlConnection.ClearAllPools()
        End Try
    End Sub

    <Fact>
    Public Sub HodinyWritesTheUnlicensedCodeAndTheTicks()
        ' Taken before the stamp, so the stamped ticks must lie between this value and the time of
        ' the assertion.
        Dim before As Long = DateTime.Now.Ticks
        Using frm As New FrmDefault
            frm.Hodiny()
        End Using
        Dim marker As String = DeCrypt(Db("SELECT Hodnota FROM settings WHERE DruhNastavenia='Lk'"), 1)
        ' An ini key whose user count is not 25, 50, 250 or 30000 gives code 0, so a marker such
        ' as "0638000000000000000" splits into "0" and the ticks.
        Assert.Equal("0", marker.Substring(0, 1))
        Assert.InRange(CLng(marker.Substring(1)), before, DateTime.Now.Ticks)
    End Sub

    <Fact>
    Public Sub ButPripojenieSaysWhetherTheConnectionWorks()
        Using frm As New FrmDefault
            frm.NacitajNastavenieIni()
            Assert.Equal("Spojenie s databázou je funkčné.", ClickAndReadMessage(frm.ButPripojenie))
            ' A wrong password makes the connection check fail; the expected texts equal the
            ' defaults that ButPripojenie_Click passes to NacitatZIni.
            frm.TextPrHeslo.Text = "zle"
            Assert.Equal("Spojenie s databázou zlyhalo.", ClickAndReadMessage(frm.ButPripojenie))
        End Using
    End Sub

    <Fact>
    Public Sub ButVisiblePassShowsAndHidesThePassword()
        Using frm As New FrmDefault
            ' The first click is expected to clear the mask, so the box starts masked; the second
            ' click puts '*' (ChrW(42)) back.
            Click(frm.ButVisiblePass)
            Assert.Equal(ChrW(0), frm.TextPrHeslo.PasswordChar)
            Click(frm.ButVisiblePass)
            Assert.Equal("*"c, frm.TextPrHeslo.PasswordChar)
        End Using
    End Sub

    <Fact>
    Public Sub AMissingIniKeyGivesTheDefault()
        Assert.Equal("predvolena", NacitatZIni("Dtb", "Chyba", "predvolena", 100, 1, ""))
    End Sub

    <Fact>
    Public Sub ErroAppendsTheMessageToTheDaysLog()
        ' The expected log text keeps the message, then a line break, then the trace without its
        ' leading spaces.
        erro("Chyba spojenia", "   at ModMySql.openMySql()")
        Dim log As String = File.ReadAllText(strCestaLog & "log_" & DateTime.Now.ToString("ddMMyyyy") & ".txt")
        Assert.Contains("Chyba spojenia" & vbCrLf & "at ModMySql.openMySql()", log)
    End Sub
End Class
