Namespace BELVONO.SOS.Data

    ''' <summary>
    ''' Reads and writes the application settings and the users in the database that the SOS
    ''' connection string names.
    ''' </summary>
    Public Class SQLServerDataAccess

        Private Shared ReadOnly Property ConnectionString() As String
            Get
                Return Configuration.ConfigurationManager.ConnectionStrings("SOS").ConnectionString
            End Get
        End Property

        ''' <summary>
        ''' True when the database can be opened; else False, with the exception text in message.
        ''' </summary>
        Public Shared Function VerifyConnection(ByRef message As String) As Boolean
            Try
                Using cn As New SqlClient.SqlConnection(ConnectionString)
                    cn.Open()
                End Using
                Return True
            Catch ex As Exception
                message = ex.Message
                Return False
            End Try
        End Function

        Public Function GetRegistrationInfo() As DataTable
            Return Query("SELECT product_id, show_registration_ind, installed_date, app_enabled_ind, db_version AS app_version FROM application_settings")
        End Function

        Public Function GetAppEnabledInd() As DataTable
            Return Query("SELECT app_enabled_ind, show_registration_ind, installed_date FROM application_settings")
        End Function

        Public Function GetShowWizardInd() As Boolean
            Dim dt As DataTable = Query("SELECT show_wizard_ind FROM application_settings")
            Return dt.Rows.Count > 0 AndAlso Not IsDBNull(dt.Rows(0)(0)) AndAlso CBool(dt.Rows(0)(0))
        End Function

        ''' <summary>
        ''' Stores the licence and stops the registration prompt.
        ''' </summary>
        Public Sub RegistrationCompleted(ByVal license As String)
            Query("UPDATE application_settings SET registration_license = @license, show_registration_ind = 0", "@license", license)
        End Sub

        Public Sub DisableApplication()
            Query("UPDATE application_settings SET app_enabled_ind = 0")
        End Sub

        Public Sub EnableApplication()
            Query("UPDATE application_settings SET app_enabled_ind = 1")
        End Sub

        ''' <summary>
        ''' True when a user of the kind asked for, parent or student, has this name and password.
        ''' </summary>
        Public Function VerifyLogin(ByVal userName As String, ByVal password As String, ByVal parent As Boolean) As Boolean
            Return Query("SELECT user_name FROM users WHERE user_name = @user_name AND password = @password AND parent_ind = @parent_ind",
                         "@user_name", userName, "@password", password, "@parent_ind", parent).Rows.Count > 0
        End Function

        ''' <summary>
        ''' Runs the statement with its parameters, given as name and value pairs, and returns its rows.
        ''' </summary>
        Friend Function Query(ByVal sql As String, ByVal ParamArray parameters() As Object) As DataTable
            Dim dt As New DataTable()
            Using cn As New SqlClient.SqlConnection(ConnectionString)
                Dim cmd As New SqlClient.SqlCommand(sql, cn)
                For i As Integer = 0 To parameters.Length - 1 Step 2
                    cmd.Parameters.AddWithValue(CStr(parameters(i)), parameters(i + 1))
                Next
                Dim da As New SqlClient.SqlDataAdapter(cmd)
                da.Fill(dt)
            End Using
            Return dt
        End Function

    End Class

End Namespace
