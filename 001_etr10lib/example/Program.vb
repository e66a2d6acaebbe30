' Example: etr10lib as a program uses it. Reads etr10.env, opens the etr10 database it names, takes the
' contract from System.vxd (SystemDrive\alranix) or, on the first run, registers it from an install key in
' the database and keeps it in System.vxd and in the database; then loads the contract back from the
' database and prints its symbol and time-limit status, the licence check of this machine, and the
' licence server's answer for the install key.
'   mono etr10libExample.exe <etr10.env> <install key>
' A database without t_contract gets the tables of etr10.sql and one install key row, as the data
' setup would give it.

Module Program

    Function Main(ByVal args As String()) As Integer
        Dim env As environItem = environItem.getItem(args(0))
        Dim initKey As String = args(1)
        Console.WriteLine("etr10.env: " & env.DBType.ToString & " " & env.SQLSVip)

        oSystemInfo = New systemInfoItem("etr10", "ｅトレ・ｅジャッジ", "Alranix", "1.0", "", "", Nothing, "appIcon")
        oUtil = New util With {.DBtype = env.DBType, .MdbFileName = env.SQLSVip, .DBUserName = "sa", .MdbPassword = "",
                               .DBSchemeName = "etr10", .VxdFolder = "alranix", .VxdFileName = "System.vxd"}
        oCore = New core(oSystemInfo, Nothing, oUtil, Nothing, Nothing)
        oDbItem = New sql.sqlDbItem(New List(Of dbModifies.dbModifyBase), Nothing, Nothing)
        oDbItem.Conn = getDBConnection(Nothing, oUtil.MdbFileName, oUtil.MdbPassword, oSystemInfo.SystemName,
                                       oUtil.DBUserName, oUtil.DBSchemeName, 5)
        If Not dbItem.isExistsColumn(oDbItem.Conn, "t_contract", "license_code") Then setupDatabase(initKey)

        Dim sys As New Contract
        If File.Exists(oUtil.getVxdPath(True)) Then
            sys.isGetData(False, oUtil.getVxdPath(True))
        Else
            sys = Contract.getNewContract(oDbItem.Conn, initKey, Today.AddYears(1), Today.AddYears(1).AddMonths(-1), 5, 201606)
            If sys Is Nothing Then
                Console.WriteLine("install key " & initKey & ": not in the database")
                Return 1
            End If
            Directory.CreateDirectory(Path.GetDirectoryName(oUtil.getVxdPath(True)))
            sys.isSetData(True)
            sys.saveToTable()
            sys.setCreateDate(oDbItem.Conn, initKey)
            Console.WriteLine("registered " & sys.LicenseCode & " from install key " & initKey)
        End If
        oSys = sys

        Dim fromDB As Contract = Contract.getSysFromDB(oDbItem.Conn, sys.LicenseCode)
        Console.WriteLine("contract " & sys.LicenseCode & " (" & Contract.getAplTitle(fromDB) & "): symbol " & fromDB.getSymbol() &
                          ", limit " & fromDB.getLimitedDate() & ", status " & fromDB.getTimeLimitStatus().ToString &
                          ", " & fromDB.getLimitedStudentsName(False))
        Try
            Console.WriteLine("licence check: " & sys.getAuthorizedStatus(Contract.AUTH_FILE_VERSION.Current, env.UsablePeriodURI).ToString)
        Catch ex As Exception
            Console.WriteLine("licence check: refused (" & ex.GetType().Name & ": " & ex.Message & ")")
        End Try
        Try
            Dim online As Contract = Contract.getNewContractOnline(env.InitContractURI, initKey, 5, 201606)
            Console.WriteLine("licence server: " & If(online Is Nothing, "install key not found", "contract " & online.LicenseCode))
        Catch ex As Exception
            Console.WriteLine("licence server: " & ex.Message.Replace(vbCrLf, " "))
        End Try

        dbItem.Disconnect(oDbItem.Conn)
        Return 0
    End Function

    Private Sub setupDatabase(ByVal pInitKey As String)
        For Each line As String In File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "etr10.sql"))
            If line.Trim() <> String.Empty AndAlso Not line.StartsWith("--") Then dbItem.executeSQL(oDbItem.Conn, line)
        Next
        Dim params As ArrayList = Nothing
        params = dbItem.setDbParameter(oDbItem.Conn, params, "@p_init_key", pInitKey)
        dbItem.executeSQL(oDbItem.Conn, "INSERT INTO t_contract (init_key, id, passwd, name, trial_div, is_limited_student, dp, dj, dh, ej, student_only, [11], [12], [26], [27], [28]) " &
                                        "VALUES (@p_init_key, 'A0001', 'sample', N'青空小学校', 0, 1, 1, 0, 0, 0, 0, 1, 1, 0, 0, 0)", params)
        Console.WriteLine("database: created the tables of etr10.sql and install key " & pInitKey)
    End Sub

End Module
