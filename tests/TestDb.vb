Imports MySqlConnector

''' <summary>
''' The tests' database (tests/config.ini), through the site's own connection helpers.
''' </summary>
Public Module TestDb
    ''' <summary>The saltKey of the licences that the tests build, and two record stamps.</summary>
    Public Const Salt As String = "shared-salt"
    Public ReadOnly Newer As New DateTime(2026, 6, 1, 10, 0, 0)
    Public ReadOnly Older As New DateTime(2025, 1, 1, 10, 0, 0)

    Public Sub Reset()
        HelpersAutoprov.Application.SetDbConnectionsII(True)
        Exec("DELETE FROM ninja_keys_license_codes; DELETE FROM ninja_keys_license_codes_params; " &
             "DELETE FROM ninja_keys_license_codes_phoneids; DELETE FROM sync_phoneids_deletes")
    End Sub

    ''' <summary>A licence code with its params and its phone ID "phone-1".</summary>
    Public Sub InsertLicence(ByVal guid As String, ByVal key As String, ByVal stamp As DateTime)
        Exec("INSERT INTO ninja_keys_license_codes VALUES (@p0, @p1, @p2)", guid, key, stamp)
        Exec("INSERT INTO ninja_keys_license_codes_params VALUES (@p0, @p1)", guid, stamp)
        Exec("INSERT INTO ninja_keys_license_codes_phoneids VALUES (@p0, 'phone-1', @p1)", key, stamp)
    End Sub

    ''' <summary>Runs the SQL with @p0, @p1, ... bound to the values.</summary>
    Public Sub Exec(ByVal sql As String, ParamArray values As Object())
        Using conn As MySqlConnection = HelpersObnorelPublic.SQL2.Open()
            Using cmd As New MySqlCommand(sql, conn)
                For i As Integer = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, values(i))
                Next
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Function Rows(ByVal sql As String) As List(Of String)
        Dim list As New List(Of String)
        Using conn As MySqlConnection = HelpersObnorelPublic.SQL2.Open()
            Using reader As MySqlDataReader = New MySqlCommand(sql, conn).ExecuteReader()
                While reader.Read()
                    list.Add(String.Join("|", Enumerable.Range(0, reader.FieldCount).Select(Function(i) Format(reader(i)))))
                End While
            End Using
        End Using
        Return list
    End Function

    Private Function Format(ByVal value As Object) As String
        If TypeOf value Is DateTime Then Return CDate(value).ToString("yyyy-MM-dd HH:mm:ss")
        Return value.ToString()
    End Function
End Module
