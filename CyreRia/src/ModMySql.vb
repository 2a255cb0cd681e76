' A MySQL helper layer that keeps one shared connection, built from the global settings
' strDtbMeno, strDtbIp, strDtbPrMeno and strDtbHeslo, and runs most queries through it. Each
' routine opens the shared connection with openMySql, runs a command or fills a DataTable through
' a MySqlDataAdapter, and closes it again, so callers cannot expect the connection to stay open
' between calls. ExecSql and ExecSqlTable are the common paths that the update, delete, lookup and
' max helpers build on. quot turns values into escaped, single-quoted literals for the SQL text
' these helpers assemble. Failures are mostly caught locally and handed to erro, and callers get
' False, Nothing, 0 or "" instead of an exception.
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports MySql.Data.MySqlClient 'pridania cez MENU > PROJEKT

Module ModMySql
    ''' <summary>
    ''' The connection string is built once, when the module is initialised, so later changes to the
    ''' four global settings do not reach ConnectDtb.
    ''' </summary>
    Dim ConnectDtb As MySqlConnection = New MySqlConnection(
               "Database=" & strDtbMeno & ";" &
               "Data Source=" & strDtbIp & ";" &
               "User Id=" & strDtbPrMeno & ";" &
               "Password=" & strDtbHeslo & ";")
    ''' <summary>
    ''' This command object is shared: ExecSql, DeleteTable and DelDevSql each replace it with a new
    ''' command.
    ''' </summary>
    Dim CommandDtb As MySqlCommand
    Dim AppDir As String = Application.StartupPath

    ''' <summary>
    ''' Reports whether the database can be reached by opening the shared connection; on success the
    ''' connection is left open.
    ''' </summary>
    Function ZistiDtbExist()
        Return openMySql()
    End Function

    Function openMySql()
        Try
            ' Closing first lets Open succeed even when an earlier caller left the connection
            ' open, because Open on an already open MySqlConnection throws.
            If ConnectDtb IsNot Nothing Then
                ConnectDtb.Close()
            End If

            ConnectDtb.Open()
            Return True
        Catch ex As Exception
            ConnectDtb.Close()
            erro(ex.Message, ex.StackTrace)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Tests a candidate set of credentials on a separate connection, so ConnectDtb keeps its own
    ''' settings; the trial connection is closed straight after a successful Open.
    ''' </summary>
    Function OverPripojenieOpenMySql(ByVal strDtbMenoOver As String, ByVal strDtbIpOver As String, ByVal strDtbPrMenoOver As String, ByVal strDtbHesloOver As String) 'strDtbMeno strDtbIp strDtbPrMeno strDtbHeslo
        Dim Connection As MySqlConnection
        Connection = New MySqlConnection(
               "Database=" & strDtbMenoOver & ";" &
               "Data Source=" & strDtbIpOver & ";" &
               "User Id=" & strDtbPrMenoOver & ";" &
               "Password=" & strDtbHesloOver & ";")
        Try
            ' Connection was just created, so this test always passes and the shared connection is
            ' closed before every trial.
            If Connection IsNot Nothing Then
                ConnectDtb.Close()
            End If
            Connection.Open()
            Connection.Close()
            Return True
        Catch ex As Exception
            Connection.Close()
            ' The message is shown and strFrmPreUdaj is set to "1" only when bolVisibleApp is
            ' True; otherwise the failure returns False silently.
            If bolVisibleApp = True Then
                MsgBox(NacitatZIni("MS", "0", "Systém sa nedokázal pripojiť na Vami definovanú databázu. Ak sa pripájate k databáze po sieti, skontrolujte pripojenie, alebo zmeňte umiestnenie databázy v nastavení.", 200, 2, ""))
                strFrmPreUdaj = "1"
                Return False
            Else
                Return False
            End If
        End Try

    End Function
    ''' <summary>
    ''' Writes the rows of InputDataTable into OutputTableName. MySqlCommandBuilder derives INSERT,
    ''' UPDATE and DELETE commands from the adapter's SELECT. Update then acts on each row's
    ''' RowState: Added rows are inserted, and Unchanged rows are skipped.
    ''' </summary>
    Sub AddRowsAtOnce(ByVal InputDataTable As DataTable, ByVal OutputTableName As String)
        Try
            Dim DTBAdapter As New MySqlDataAdapter
            Dim DtbCommand As New MySqlCommand
            Dim DTB_OutputTable As New DataTable
            openMySql()

            'First Fill OutputTable With Necessary Access Table Info
            DtbCommand.Connection = ConnectDtb
            DtbCommand.CommandText = "SELECT * FROM " & OutputTableName
            DTBAdapter.SelectCommand = DtbCommand
            DTBAdapter.Fill(DTB_OutputTable)
            ' Copy keeps the input rows' RowState, which is what Update reads. The rows filled
            ' from the table above are replaced; only the adapter's SelectCommand is still used,
            ' by the command builder.
            DTB_OutputTable = InputDataTable.Copy

            Dim cmdBuilder As New MySqlCommandBuilder(DTBAdapter)
            DTBAdapter.Update(DTB_OutputTable)

            ConnectDtb.Close()
        Catch ex As Exception
            ConnectDtb.Close()
            erro(ex.Message, ex.StackTrace)
        End Try
    End Sub


    ''' <summary>
    ''' Field goes into the statement as a column name, unquoted. text is escaped and quoted by
    ''' quot, and Id is concatenated as a number.
    ''' </summary>
    Sub UpdateSerNum(ByVal Id As Integer, ByVal Field As String, ByVal text As String)
        Try
            ExecSql("UPDATE( machines ) SET " & Field & " = " & quot(text) & " WHERE ID =" & Id)
        Catch ex As Exception
            erro(ex.Message, ex.StackTrace)
        End Try
    End Sub
    Sub UpdateIpa(ByVal Id As Integer, ByVal Ip As String)
        Try
            ExecSql("UPDATE( machines ) SET Ip= " & quot(Ip) & " WHERE ID =" & Id)
        Catch ex As Exception
            erro(ex.Message, ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' ExecuteScalar is used for any statement and its result is discarded, so this serves for
    ''' INSERT, UPDATE and DELETE alike. Errors go to erro and never reach the caller.
    ''' </summary>
    Sub ExecSql(ByVal SQLString As String)
        Try
            CommandDtb = New MySqlCommand(SQLString, ConnectDtb)
            openMySql()
            CommandDtb.ExecuteScalar()
            ConnectDtb.Close()
        Catch ex As Exception
            ConnectDtb.Close()
            erro(ex.Message, ex.StackTrace)
        End Try
    End Sub
    ''' <summary>
    ''' Returns every row of the query, or Nothing on failure. GetMax and SqlNavratStr rely on that
    ''' Nothing, turning it into 0 or "".
    ''' </summary>
    Function ExecSqlTable(ByVal SQLString As String) As DataTable
        Try
            Dim datTable As New DataTable
            Dim datAdapter As New MySqlDataAdapter
            openMySql()
            Dim cmd As MySqlCommand = New MySqlCommand(SQLString, ConnectDtb)
            datAdapter.SelectCommand = cmd

            datAdapter.Fill(datTable)
            datAdapter.Dispose()
            ConnectDtb.Close()
            Return datTable
        Catch ex As Exception
            ConnectDtb.Close()
            erro(ex.Message, ex.StackTrace)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns column strUdaj of the first row. It gives "" when there are no rows, the column is
    ''' missing or the value is DBNull, since converting DBNull to String throws. It gives Nothing
    ''' when the query itself fails.
    ''' </summary>
    Function ExecSqlTableHodnota(ByVal SQLString As String, ByVal strUdaj As String)

        Try
            Dim datTable As New DataTable
            Dim datAdapter As New MySqlDataAdapter
            openMySql()
            Dim cmd As MySqlCommand = New MySqlCommand(SQLString, ConnectDtb)
            datAdapter.SelectCommand = cmd

            datAdapter.Fill(datTable)
            datAdapter.Dispose()
            ConnectDtb.Close()
            Try
                Dim strVratString As String = datTable.Rows(0).Item(strUdaj)
                Return strVratString
            Catch ex As Exception
                Return ""
            End Try
        Catch ex As Exception
            ConnectDtb.Close()
            erro(ex.Message, ex.StackTrace)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Removes all rows but keeps the table. Unlike CleanTab, failures are swallowed without
    ''' calling erro.
    ''' </summary>
    Sub DeleteTable(strTable As String)
        Try
            CommandDtb = New MySqlCommand("DELETE FROM " & strTable & ";", ConnectDtb)
            openMySql()
            CommandDtb.ExecuteScalar()
            ConnectDtb.Close()
        Catch ex As Exception
            ConnectDtb.Close()
        End Try
    End Sub

    ''' <summary>
    ''' MAX over an empty table yields one row holding NULL, which becomes 0. For IDs 3 and 7 the
    ''' result is 7.
    ''' </summary>
    Function GetMax(ByVal tbl As String, ByVal Item As String) As Long
        Try
            Dim strHlad As String = "SELECT MAX(" & Item & ") FROM " & tbl
            Dim dtbTable As DataTable
            dtbTable = ExecSqlTable(strHlad)
            Dim drw As DataRow = dtbTable.Rows(0)
            Dim val As Long = 0
            openMySql()
            If drw.Item(0) IsNot DBNull.Value Then
                val = drw.Item(0)
            End If
            ConnectDtb.Close()
            Return val
        Catch ex As Exception
            ConnectDtb.Close()
            erro(ex.Message, ex.StackTrace)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Escaping uses MySqlHelper.EscapeString, so O'Neil becomes 'O\'Neil', and Nothing becomes ''.
    ''' </summary>
    Public Function quot(ByVal str As String) As String
        Try
            Return "'" & If(str Is Nothing, "", MySqlHelper.EscapeString(str)) & "'"
        Catch ex As Exception
            erro(ex.Message, ex.StackTrace)
        End Try
    End Function

    ''' <summary>
    ''' WHERE 0=1 returns no rows but still fails when the table is missing. Any exception,
    ''' including a connection failure, therefore yields False.
    ''' </summary>
    Public Function TabExist(ByVal Tbl As String) As Boolean
        Try
            Dim datTable As New DataTable
            Dim datAdapter As New MySqlDataAdapter
            openMySql()
            Dim cmd As MySqlCommand = New MySqlCommand("SELECT * FROM " & Tbl & " WHERE 0=1;", ConnectDtb)
            datAdapter.SelectCommand = cmd

            datAdapter.Fill(datTable)
            datAdapter.Dispose()
            ConnectDtb.Close()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Creates the table with a fixed column layout. For Text(n), MySQL picks the smallest TEXT
    ''' type able to hold n characters. If the table already exists, the error goes to erro.
    ''' </summary>
    Public Sub CreateAttTab(ByVal Tbl As String)
        Try
            Dim Command As New MySqlCommand
            Dim sql As String
            sql = "CREATE TABLE " & Tbl & " (Id Integer,IdZam Integer,Dat DateTime,Den Text(50),Ticks Text(50),VerifyMode Text(50),InOutMode Text(50),Ex Text(50),Device Text(50),Uprava Text(50),text1 Text(100),text2 Text(100),text3 Text(100),text4 Text(100),text5 Text(100),text6 Text(100),text7 Text(100),text8 Text(100),text9 Text(100));"
            openMySql()
            Command = New MySqlCommand(sql, ConnectDtb)
            Command.ExecuteNonQuery()
            ConnectDtb.Close()
        Catch ex As Exception
            erro(ex.Message, ex.StackTrace)
        End Try
    End Sub

    Public Sub CreateUserTab(ByVal Tbl As String)
        Try
            Dim Command As New MySqlCommand
            openMySql()
            Dim sql = "CREATE TABLE " & Tbl & " (USERID Integer,MenoPrzko Text(50),Verify Text(50),Password Text(50),CardNo Text(50),Privilege Integer,Enabled Text(50),Reserved Text(50));"
            Command = New MySqlCommand(sql, ConnectDtb)
            Command.ExecuteNonQuery()
            ConnectDtb.Close()
        Catch ex As Exception
            erro(ex.Message, ex.StackTrace)
        End Try
    End Sub


    ''' <summary>
    ''' The machines table is read with an explicit column list; any other table is read with all of
    ''' its columns.
    ''' </summary>
    Public Function GetTab(ByVal tbl As String) As DataTable
        Try
            Dim sql As String
            If tbl = "machines" Then
                sql = "SELECT ID,DeviceName,Status,MachineNo,CommType,BaudRate,IP,Port,SerialNumber,FirmwareVer,IdPrevadzka FROM machines;"
            Else
                sql = "Select * FROM " & tbl
            End If
            Return ExecSqlTable(sql)
        Catch ex As Exception
            erro(ex.Message, ex.StackTrace)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Same effect as DeleteTable, but it runs through ExecSql, so failures are reported to erro.
    ''' </summary>
    Sub CleanTab(ByVal tbl As String)
        Try
            Dim sql As String = "DELETE FROM " & tbl

            ExecSql(sql)
        Catch ex As Exception
            erro(ex.Message, ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' MachineNo and BaudRate are inserted unquoted as numbers, and the other columns go through
    ''' quot. A missing column or a DBNull value passed to quot throws here and gives False. Errors
    ''' inside ExecSql are caught there, so they still return True.
    ''' </summary>
    Public Function AddMachine(ByVal row As DataRow, ByVal CNT As Long) As Boolean
        Try
            Dim sql As Object
            sql = "INSERT INTO machines (Status,MachineNo,DeviceName,CommType,BaudRate,IP,Port,IdPrevadzka) VALUES (" & quot(row.Item("Status")) & "," & row.Item("MachineNo") & "," & quot(row.Item("DeviceName")) & "," & quot(row.Item("CommType")) & "," & row.Item("BaudRate") & "," & quot(row.Item("IP")) & "," & quot(row.Item("Port")) & "," & quot(row.Item("IdPrevadzka")) & ")"

            ExecSql(sql)
        Catch ex As Exception
            erro(ex.Message, ex.StackTrace)
            Return False
        End Try

        Return True
    End Function


    ''' <summary>
    ''' Only id is bound as a parameter; the table name is concatenated into the statement.
    ''' </summary>
    Public Sub DelDevSql(ByVal tbl As String, ByVal id As String)
        Try
            Dim sql As String = "DELETE FROM " & tbl & " WHERE ID = @id"
            CommandDtb = New MySqlCommand(sql, ConnectDtb)
            CommandDtb.Parameters.AddWithValue("@id", id)
            openMySql()
            CommandDtb.ExecuteScalar()
            ConnectDtb.Close()
        Catch ex As Exception
            ConnectDtb.Close()
            erro(ex.Message, ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Works like ExecSqlTableHodnota but builds on ExecSqlTable. When that query fails, tableVyp
    ''' is Nothing, so the inner Catch returns "".
    ''' </summary>
    Function SqlNavratStr(ByVal strSQLRows As String, ByVal strCells As String)
        Try
            Dim tableVyp As DataTable

            Dim strNast As String
            tableVyp = ExecSqlTable(strSQLRows)
            openMySql()
            Try
                strNast = tableVyp.Rows(0).Item(strCells)
            Catch ex As Exception
                strNast = ""
            End Try
            ConnectDtb.Close()
            Return strNast
        Catch ex As Exception
            erro(ex.Message, ex.StackTrace)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' The filter is set on the copy's DefaultView only. The returned table still holds every row,
    ''' so callers must read its DefaultView; for example, "Id &gt; 5" hides rows in the view only.
    ''' An invalid filter expression goes to erro and returns Nothing.
    ''' </summary>
    Function DataTableSqlDataTable(ByVal datDataTable As DataTable, ByVal strPrikaz As String)
        Try
            Dim CopyDtb As DataTable = datDataTable.Copy
            Dim view As DataView = CopyDtb.DefaultView
            view.RowFilter = strPrikaz
            Return CopyDtb
        Catch ex As Exception
            erro(ex.Message, ex.StackTrace)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Scans the rows in order and returns column CellsWhereHodnota of the first row whose
    ''' CellsSelect equals CellsSelectHodnota. With no match, the loop ends and the function returns
    ''' Nothing; an exception gives "".
    ''' </summary>
    Function HodnotaTableNavratString(ByVal table As DataTable, ByVal CellsSelect As String, ByVal CellsSelectHodnota As String, ByVal CellsWhereHodnota As String)
        Try
            For I As Integer = 0 To table.Rows.Count - 1
                If table.Rows(I).Item(CellsSelect) = CellsSelectHodnota Then
                    Dim strHodnotaVyberuString As String = table.Rows(I).Item(CellsWhereHodnota)
                    Return strHodnotaVyberuString
                End If
            Next
        Catch ex As Exception
            Return ""
        End Try
    End Function

End Module
