''' <summary>
''' Sets the database that the SOS connection string names, on the SQL Server stand-in that the test
''' command starts: patched as the installer does, its settings row and two users, a teacher and a
''' student.
''' </summary>
Public Module TestDb

    Public Sub Reset(ByVal installedDaysAgo As Integer, ByVal showRegistration As Boolean, ByVal appEnabled As Boolean)
        Dim sb As New SqlClient.SqlConnectionStringBuilder(Configuration.ConfigurationManager.ConnectionStrings("SOS").ConnectionString)
        If CInt(NsDbCa.NsisMethods.GetSoshDbVersion(0, sb.DataSource, sb.InitialCatalog, sb.UserID, sb.Password)(0)) <> 0 Then
            NsDbCa.NsisMethods.PatchSoshDb(0, sb.DataSource, sb.InitialCatalog, sb.UserID, sb.Password, "1.0")
        End If
        Query("DELETE FROM application_settings; DELETE FROM users; INSERT INTO users (user_name, password, parent_ind) VALUES ('teacher', 'apple', 1), ('student', 'pear', 0)")
        Query("INSERT INTO application_settings (db_version, installed_date, show_registration_ind, app_enabled_ind) VALUES ('1.0', @date, @show, @enabled)",
              "@date", Now.AddDays(-installedDaysAgo), "@show", showRegistration, "@enabled", appEnabled)
    End Sub

    Public Function Query(ByVal sql As String, ByVal ParamArray parameters() As Object) As DataTable
        Return BELVONO.SOS.Data.DataObjectFactory.GetDataAccessObject().Query(sql, parameters)
    End Function

    ''' <summary>
    ''' Runs the action with the SOS connection string pointing where no server listens. Loaded
    ''' settings are read-only: Mono's flag for that is cleared first.
    ''' </summary>
    Public Sub WithDatabaseStopped(ByVal action As Action)
        Dim objSettings As Configuration.ConnectionStringSettings = Configuration.ConfigurationManager.ConnectionStrings("SOS")
        Dim strSaved As String = objSettings.ConnectionString
        GetType(Configuration.ConfigurationElement).GetField("readOnly", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(objSettings, False)
        objSettings.ConnectionString = "Data Source=127.0.0.1,1;Connect Timeout=2"
        Try
            action()
        Finally
            objSettings.ConnectionString = strSaved
        End Try
    End Sub

End Module
