Imports MySql.Data.MySqlClient
Public Class FrmDefault

    Dim tabMachines As DataTable
    Dim appMutex As Threading.Mutex
    Dim cas As Timer

    Private Sub FrmDefault_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            Dim RunningProcess As Boolean
            ' The third argument comes back True only if this call created the named mutex. False
            ' means another process already holds the name, so this instance exits. The field
            ' keeps the mutex alive for the form's lifetime.
            appMutex = New System.Threading.Mutex(False, "MutexCyreRia", RunningProcess)
            If RunningProcess = False Then
                Application.Exit()
            End If

            NacitajNastavenieIni()
            NacitajNastavenieDtb()
            ' The form stays hidden. It works as a background process whose only visible parts are
            ' the connection-test controls.
            Me.Visible = False

            ' Runs once at once, then every 60000 ms (one minute) through the timer below.
            Hodiny()

            ' zapne hodiny
            Dim tmr As New Timer
            tmr.Enabled = True
            tmr.Interval = 60000
            AddHandler tmr.Tick, AddressOf Hodiny
            tmr.Start()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Rereads the ini file on each tick, so a changed host is picked up. It writes the "Lk"
    ''' setting only when the database host is local.
    ''' </summary>
    Sub Hodiny()
        Dim DateTime As DateTime
        Try
            NacitajNastavenieIni()
            If Me.TextIp.Text = "localhost" Or Me.TextIp.Text = "127.0.0.1" Then
                DateTime = DateTime.Now
                Dim cislo As Byte = ZistiCisloLicencie(intLicenUser)
                ' The code and the tick count are joined as text, e.g. code 2 and ticks 638000
                ' give "2638000", which is then encrypted with key index 1.
                Dim strData As String = Crypt(cislo & DateTime.Ticks, 1)
                ' The encrypted text is escaped so quote characters in it cannot break the SQL
                ' string literal.
                ExecSql("UPDATE settings SET Hodnota='" & MySqlHelper.EscapeString(strData) & "' WHERE DruhNastavenia='Lk';")
            End If


        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Maps a licensed user count to a one-digit code, e.g. 250 → 3. Any count not listed gives 0.
    ''' </summary>
    Function ZistiCisloLicencie(ByVal intCislo As Integer)
        Select Case intCislo
            Case 25 : Return 1
            Case 50 : Return 2
            Case 250 : Return 3
            Case 30000 : Return 4
            Case Else : Return 0
        End Select
    End Function

    Sub NacitajNastavenieDtb()
        Try
            tabMachines = ExecSqlTable("SELECT * FROM machines;")
        Catch ex As Exception
            erro(ex.Message, ex.StackTrace)
            ' nenačíta sa nastavenie z databázy
        End Try
    End Sub

    Sub NacitajNastavenieIni()
        Try
            ' Each database setting is decrypted with its own key index, from 0 to 3.
            strDtbHeslo = DeCrypt(NacitatZIni("Dtb", "PrHeslo", "", 100, 1, ""), 2)
            strDtbIp = DeCrypt(NacitatZIni("Dtb", "DtbIP", "", 100, 1, ""), 3)
            strDtbMeno = DeCrypt(NacitatZIni("Dtb", "DtbName", "", 100, 1, ""), 0)
            strDtbPrMeno = DeCrypt(NacitatZIni("Dtb", "PrMeno", "", 100, 1, ""), 1)

            strLicencnyKey = DeCrypt(NacitatZIni("System", "LK", "", 500, 1, ""), 1)
            strLicenFirma = DeCrypt(NacitatZIni("System", "LF", "", 500, 1, ""), 2)

            ' The user count decoded from the licence key feeds ZistiCisloLicencie in Hodiny.
            intLicenUser = (ZistPocetUserLicenciaRetunInteger(strLicencnyKey))

            ' Filling the text boxes lets ButPripojenie test exactly the loaded settings. Hodiny's
            ' localhost check also reads TextIp.
            Me.TextDatabase.Text = strDtbMeno
            Me.TextPrMeno.Text = strDtbPrMeno
            Me.TextPrHeslo.Text = strDtbHeslo
            Me.TextIp.Text = strDtbIp
        Catch ex As Exception

        End Try
    End Sub

    Private Sub ButPripojenie_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButPripojenie.Click
        If OverPripojenieOpenMySql(TextDatabase.Text, TextIp.Text, TextPrMeno.Text, TextPrHeslo.Text) = True Then
            MsgBox(NacitatZIni("FSA", "23", "Spojenie s databázou je funkčné.", 100, 2, ""))
        Else
            MsgBox(NacitatZIni("FSA", "24", "Spojenie s databázou zlyhalo.", 100, 2, ""))
        End If
    End Sub

    Private Sub ButVisiblePass_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButVisiblePass.Click
        ' ChrW(0) turns masking off and ChrW(42), the asterisk, turns it on, so each click toggles
        ' between the two.
        TextPrHeslo.PasswordChar = If(TextPrHeslo.PasswordChar = ChrW(0), ChrW(42), ChrW(0))
    End Sub
End Class
