Imports System.IO
Imports System.Web
Imports AutoprovLibs.v2.Structures.DB
Imports AutoprovLibs.v2.Structures.Sync
Imports HelpersObnorelPublic
Imports MySqlConnector

Namespace HelpersAutoprov

    Public Class Application
        ''' <summary>
        ''' Stores the value of the named application variable, when reload is True or nothing is
        ''' stored under the name yet.
        ''' </summary>
        Public Shared Sub SetApplicationGlobalVariable(ByVal name As String, ByVal reload As Boolean)
            ' HttpContext.Current is Nothing outside a request, so this throws when called from a
            ' background thread.
            Dim app As HttpApplicationState = HttpContext.Current.Application
            ' Without reload, the value stored by the first call stays for the application's
            ' lifetime.
            If reload = False AndAlso app(name) IsNot Nothing Then Exit Sub
            ' Any other name stores nothing, even when reload is True.
            Select Case name
                Case "AppVarName_License"
                    app(name) = New AutoprovLibs.ServerLicense.Lic()
                Case "Application_Context"
                    ' This keeps the current request's context object in application state after
                    ' that request ends.
                    app(name) = HttpContext.Current
            End Select
        End Sub

        ''' <summary>
        ''' Reads the database connection from config.ini in the site folder: its key=value lines
        ''' form the connection string.
        ''' </summary>
        Public Shared Sub SetDbConnectionsII(ByVal reload As Boolean)
            ' In Visual Basic, Nothing compares equal to "", so an unset ConnectionString is also
            ' loaded here.
            If reload = False AndAlso SQL2.ConnectionString > "" Then Exit Sub
            Dim iniPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "config.ini")
            ' When the file is missing, ConnectionString stays as it was, possibly empty, and the
            ' next SQL2.Open fails.
            If File.Exists(iniPath) = False Then Exit Sub
            ' Example: the lines "[client]", "server=localhost", "; note" and " port=3306 " give
            ' "server=localhost;port=3306". Section headers, comment lines and lines without "="
            ' are dropped.
            SQL2.ConnectionString = String.Join(";", File.ReadAllLines(iniPath).Select(Function(l) l.Trim()).Where(
                Function(l) l.Contains("=") AndAlso l.StartsWith(";") = False AndAlso l.StartsWith("[") = False))
        End Sub

        Public Class v2
            Public Shared Sub SetApplicationGlobalVariable(ByVal config As AutoprovLibs.v2.Structures.Config, ByVal interactionType As AutoprovLibs.v2.Structures.Config.Enums.InteractionType, ByVal reload As Boolean)
                Dim app As HttpApplicationState = HttpContext.Current.Application
                ' Example: Notifications gives the key "AppVarName_Config_Notifications".
                Dim name As String = "AppVarName_Config_" & interactionType.ToString()
                ' What is stored is a reference to the caller's config object, so later changes to
                ' that object show through the application variable.
                If reload Or app(name) Is Nothing Then app(name) = config
            End Sub
        End Class
    End Class

    Public Class Service
        Public Shared Function GetServiceType() As AutoprovSharedLibs.Enums.Services.ServiceType
            ' Example: "?a=1&master_sync" splits into "a=1" and "master_sync".
            Dim query As String() = HttpContext.Current.Request.Url.Query.TrimStart("?"c).Split("&"c)
            ' The comparison is exact and case-sensitive on the whole item, so "master_sync=1" or
            ' "Master_Sync" gives Unknown.
            If query.Contains("master_sync") Then Return AutoprovSharedLibs.Enums.Services.ServiceType.MasterSync
            Return AutoprovSharedLibs.Enums.Services.ServiceType.Unknown
        End Function
    End Class

End Namespace

Namespace HelpersAutoprov.Enums
    Public Class Sync
        Public Enum RequestType
            TriggerByBgTask
            SpecificLicense
            LicensedDevices
        End Enum

        Public Enum ServerSyncTypes
            BG_AUTOPROV_MS_SYNC
        End Enum
    End Class
End Namespace

Namespace HelpersAutoprov.Queries
    ''' <summary>
    ''' The sync's queries on the tables of schema.sql. Each DB class is named as its table and its
    ''' properties as the columns.
    ''' </summary>
    Public Class Sync
        ''' <summary>Every row of the four tables whose RoboTimeStamp is not before timeStamp.</summary>
        Public Shared Function GetLicenses(ByVal timeStamp As DateTime) As SyncResponse
            ' The comparison is >=, so a row stamped exactly at timeStamp is returned again on the
            ' next pull with the same timeStamp. Save's upsert then writes the same values over
            ' it.
            Return SelectLicenses("RoboTimeStamp >= @p", "RoboTimeStamp >= @p", timeStamp)
        End Function

        ''' <summary>The licence's code, its params, its phone IDs and its phone-ID deletes.</summary>
        Public Shared Function GetLicenses(ByVal licenseKey As String) As SyncResponse
            ' The params table has no LicenseKey column, so its rows are matched through the GUIDs
            ' of the licence's codes. The other three tables filter on their own LicenseKey, and
            ' both filters share the single @p.
            Return SelectLicenses("LicenseKey = @p", "LicenseCodeGUID IN (SELECT GUID FROM ninja_keys_license_codes WHERE LicenseKey = @p)", licenseKey)
        End Function

        Private Shared Function SelectLicenses(ByVal where As String, ByVal whereParams As String, ByVal value As Object) As SyncResponse
            ' All four reads share one connection, which the Using block closes even though Return
            ' is inside it.
            Using conn As MySqlConnection = SQL2.Open()
                Return New SyncResponse With {
                    .LicenseCodes = Read(Of ninja_keys_license_codes)(conn, where, value),
                    .LicenseCodesParams = Read(Of ninja_keys_license_codes_params)(conn, whereParams, value),
                    .LicenseCodesPhoneIDs = Read(Of ninja_keys_license_codes_phoneids)(conn, where, value),
                    .PhoneIdsDeletes = Read(Of sync_phoneids_deletes)(conn, where, value)
                }
            End Using
        End Function

        Private Shared Function Read(Of T As New)(ByVal conn As MySqlConnection, ByVal where As String, ByVal value As Object) As List(Of T)
            Dim list As New List(Of T)
            ' The table name comes from T's name and the where text is spliced into the SQL. Only
            ' value is sent as parameter @p, so where must be a fixed fragment such as those in
            ' the two GetLicenses.
            Using cmd As New MySqlCommand("SELECT * FROM " & GetType(T).Name & " WHERE " & where, conn)
                cmd.Parameters.AddWithValue("@p", value)
                Using reader As MySqlDataReader = cmd.ExecuteReader()
                    While reader.Read()
                        Dim item As New T
                        For Each prop As Reflection.PropertyInfo In GetType(T).GetProperties()
                            ' Each property must have a column of the same name whose value can be
                            ' assigned to it. A missing column, or a NULL going into a String or
                            ' DateTime, makes this throw and ends the whole read.
                            prop.SetValue(item, reader(prop.Name))
                        Next
                        list.Add(item)
                    End While
                End Using
            End Using
            Return list
        End Function

        ''' <summary>
        ''' These wrappers only forward to Save. Because countTotal and count are ByRef, the
        ''' caller's running totals grow across several calls.
        ''' </summary>
        Public Shared Sub SaveLicenseCodes(ByVal useInternRequest As Boolean, ByVal items As List(Of ninja_keys_license_codes), ByRef countTotal As Integer, ByVal dbIndex As Integer, ByRef count As Integer)
            Save(items, countTotal, count)
        End Sub

        Public Shared Sub SaveLicenseCodesParams(ByVal items As List(Of ninja_keys_license_codes_params), ByRef countTotal As Integer, ByVal dbIndex As Integer, ByRef count As Integer)
            Save(items, countTotal, count)
        End Sub

        Public Shared Sub SaveLicenseCodesPhoneIDs(ByVal items As List(Of ninja_keys_license_codes_phoneids), ByRef countTotal As Integer, ByVal dbIndex As Integer, ByRef count As Integer)
            Save(items, countTotal, count)
        End Sub

        ''' <summary>Inserts each record, or updates the one with its key (the table's primary key).</summary>
        Private Shared Sub Save(Of T)(ByVal items As List(Of T), ByRef countTotal As Integer, ByRef count As Integer)
            ' An empty list returns before any connection opens and leaves both counts unchanged.
            If items.Count = 0 Then Exit Sub
            Dim cols As String() = GetType(T).GetProperties().Select(Function(p) p.Name).ToArray()
            ' Example for ninja_keys_license_codes_params: "INSERT INTO
            ' ninja_keys_license_codes_params (LicenseCodeGUID, RoboTimeStamp) VALUES
            ' (@LicenseCodeGUID, @RoboTimeStamp) ON DUPLICATE KEY UPDATE LicenseCodeGUID =
            ' VALUES(LicenseCodeGUID), RoboTimeStamp = VALUES(RoboTimeStamp)".
            Dim sql As String = String.Format("INSERT INTO {0} ({1}) VALUES (@{2}) ON DUPLICATE KEY UPDATE {3}",
                                              GetType(T).Name, String.Join(", ", cols), String.Join(", @", cols),
                                              String.Join(", ", cols.Select(Function(c) c & " = VALUES(" & c & ")")))
            Using conn As MySqlConnection = SQL2.Open()
                ' Each item runs as its own statement with no transaction around them. An
                ' exception midway leaves the earlier items written and already counted.
                For Each item As T In items
                    Using cmd As New MySqlCommand(sql, conn)
                        For Each prop As Reflection.PropertyInfo In GetType(T).GetProperties()
                            cmd.Parameters.AddWithValue("@" & prop.Name, prop.GetValue(item))
                        Next
                        cmd.ExecuteNonQuery()
                    End Using
                    ' The counts go up once per item sent, not per row changed, so an upsert that
                    ' changes nothing still adds 1.
                    countTotal += 1
                    count += 1
                Next
            End Using
        End Sub

        ''' <summary>Deletes each listed phone ID of its licence from the licence's phone IDs.</summary>
        Public Shared Sub DeletePhoneIDs(ByVal items As List(Of sync_phoneids_deletes), ByRef countTotal As Integer, ByRef count As Integer)
            If items.Count = 0 Then Exit Sub
            Using conn As MySqlConnection = SQL2.Open()
                For Each item As sync_phoneids_deletes In items
                    Using cmd As New MySqlCommand("DELETE FROM ninja_keys_license_codes_phoneids WHERE LicenseKey = @LicenseKey AND PhoneId = @PhoneId", conn)
                        cmd.Parameters.AddWithValue("@LicenseKey", item.LicenseKey)
                        cmd.Parameters.AddWithValue("@PhoneId", item.PhoneId)
                        ' ExecuteNonQuery returns the number of rows removed, so a delete entry
                        ' whose phone ID is not present adds 0 to both counts.
                        Dim deleted As Integer = cmd.ExecuteNonQuery()
                        countTotal += deleted
                        count += deleted
                    End Using
                Next
            End Using
        End Sub
    End Class
End Namespace
