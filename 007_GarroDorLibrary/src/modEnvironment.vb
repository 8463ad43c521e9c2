''' <summary>
''' Keeps the administrator credentials as SecureStrings, starting from built-in defaults that
''' EvaluateEnvironmentVariables replaces from the SIMON_ADMIN_USER and SIMON_ADMIN_PASS variables,
''' and lets the host store new values for those variables for the user.
''' </summary>
Friend Module ModEnvironment

    Friend AdminUsername As Security.SecureString = ConvertToSecureString("<ADMIN_USER>")
    Friend AdminPassword As Security.SecureString = ConvertToSecureString("<ADMIN_PASSWORD>")
    ''' <summary>
    ''' Stay True while the built-in default is in use; each turns False only when its variable held
    ''' a non-blank value.
    ''' </summary>
    Friend DefaultAdminUsernameIsSet As Boolean = True
    Friend DefaultAdminPasswordIsSet As Boolean = True

    Friend Sub EvaluateEnvironmentVariables()
        Dim AdminUsernameFromEnv As String = Environment.GetEnvironmentVariable("SIMON_ADMIN_USER")
        Dim AdminPasswordFromEnv As String = Environment.GetEnvironmentVariable("SIMON_ADMIN_PASS")

        ' A missing or whitespace-only variable leaves both the current value and its flag
        ' untouched.
        If Not String.IsNullOrWhiteSpace(AdminUsernameFromEnv) Then
            AdminUsername = ConvertToSecureString(AdminUsernameFromEnv)
            DefaultAdminUsernameIsSet = False
        End If

        If Not String.IsNullOrWhiteSpace(AdminPasswordFromEnv) Then
            AdminPassword = ConvertToSecureString(AdminPasswordFromEnv)
            DefaultAdminPasswordIsSet = False
        End If
    End Sub

    Friend Function SetEnvironmentVariable(variable As String, value As String) As Boolean

        If String.IsNullOrWhiteSpace(variable) Then Return False

        Try
            ' Written to the user's environment rather than this process's block, so
            ' EvaluateEnvironmentVariables run in this process will not see it.
            Environment.SetEnvironmentVariable(variable, value, EnvironmentVariableTarget.User)
            LogInfo($"Environment variable '{variable}' has been set")
            Return True
        Catch Exception As Security.SecurityException
            LogInfo($"Could not set environment variable")
            LogError(Exception)
        Catch Exception As Exception
            LogError(Exception)
        End Try

        Return False
    End Function


    Friend Function SetAdminUser(value As String) As Boolean
        Return SetEnvironmentVariable("SIMON_ADMIN_USER", value)
    End Function

    Friend Function SetAdminPassword(value As String) As Boolean
        Return SetEnvironmentVariable("SIMON_ADMIN_PASS", value)
    End Function

End Module
