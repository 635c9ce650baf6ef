Imports DatabaseManager
Imports Singletons

''' <summary>
''' Example for 006 DatabaseManager: opens the database the settings name (or the one given),
''' upgrades it, prints its schema version and the rows of the query given.
''' Usage: DatabaseManagerExample "query" [FireBird path.fdb | MySQL]
''' Message boxes the library shows are printed and answered with OK; its database chooser and the
''' dialogs that opens are left to the user. A database that can't be opened ends it with the library's message.
''' </summary>
Module Program
    Function Main(ByVal args As String()) As Integer
        If args.Length = 0 Then
            Console.WriteLine("Usage: DatabaseManagerExample ""query"" [FireBird path.fdb | MySQL]")
            Return 1
        End If
        Dim settings As CSettingsManager = CSettingsManager.GetInstance
        If args.Length > 1 Then
            settings.SaveSetting(CSettingsManager.SettingTypes.DatabaseType, args(1))
            settings.SaveSetting(CSettingsManager.SettingTypes.DatabaseServer, If(args(1).ToUpper = "MYSQL", "tanda", "localhost"))
            settings.SaveSetting(CSettingsManager.SettingTypes.DatabaseLocation, If(args.Length > 2, args(2), "tanda"))
        End If
        Dim boxes As New Timer With {.Interval = 100}
        AddHandler boxes.Tick, Sub()
                                   For Each f As Form In New ArrayList(Application.OpenForms)
                                       If f.Modal AndAlso f.Visible AndAlso f.GetType.DeclaringType Is GetType(MessageBox) Then
                                           Console.WriteLine("[message box] " & f.Text)
                                           f.Close()
                                       End If
                                   Next
                               End Sub
        boxes.Start()

        Dim db As CDatabaseManager
        Try
            db = CDatabaseManager.GetInstance
        Catch ex As ApplicationException
            Console.WriteLine(ex.Message)
            Return 1
        End Try
        Console.WriteLine("Database: {0} {1} on {2}", db.DatabaseType, settings.GetSetting(CSettingsManager.SettingTypes.DatabaseLocation), settings.GetSetting(CSettingsManager.SettingTypes.DatabaseServer))
        Console.WriteLine("Schema version: " & db.GetDataView("select setting from settingsnum where settingname = 'DB_Version'")(0)(0).ToString)
        Dim rows As DataView = db.GetDataView(args(0))
        Console.WriteLine(String.Join(vbTab, rows.Table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
        For Each row As DataRowView In rows
            Console.WriteLine(String.Join(vbTab, row.Row.ItemArray.Select(Function(v) Convert.ToString(v))))
        Next
        Console.WriteLine("{0} row(s)", rows.Count)
        Return 0
    End Function
End Module
