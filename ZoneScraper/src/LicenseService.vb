Imports Microsoft.Data.Sqlite
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Data.SqlClient

Public Class LicenseService

    ' ── MSSQL (license database) ──────────────────────────────────────────────

    Public Const SQL_CONNECTION As String =
        "Server=<server>;" &
        "Database=<database>;" &
        "User Id=<user>;" &
        "Password=<password>;" &
        "Encrypt=True;" &
        "TrustServerCertificate=False;" &
        "MultipleActiveResultSets=True;" &
        "Connection Timeout=10;"

    ''' <summary>
    ''' Set only by Init. Every local storage method dereferences it, so Init must run before
    ''' StartTrial or any activation call that saves.
    ''' </summary>
    Private Shared _db As SQLiteService
    ''' <summary>
    ''' Starts as a blank LicenseInfo. Loading, activation, deactivation and a failed verification
    ''' each replace the whole object rather than change it, so a caller holding an earlier Current
    ''' reference does not see the new state.
    ''' </summary>
    Private Shared _license As New LicenseInfo

    Public Shared ReadOnly Property Current As LicenseInfo
        Get
            Return _license
        End Get
    End Property

    ' ── Init — called once at startup ─────────────────────────────────────────

    Public Shared Sub Init(db As SQLiteService)
        _db = db
        ' The table must exist before the load on the next line reads it. On first run the load
        ' finds no row and keeps the blank license.
        EnsureLocalTable()
        LoadFromLocalDb()

        ' Generate machine ID if first run
        If String.IsNullOrEmpty(_license.MachineId) Then
            ' Runs only when no stored ID was loaded, so the hash is computed once and then
            ' persisted for later runs.
            _license.MachineId = GetMachineId()
            SaveToLocalDb()
        End If

        ' Start trial if first time
        If _license.Tier = LicenseTier.Free AndAlso _license.TrialStarted = Nothing Then
            ' Only a Free license with no recorded trial date starts a trial. StartTrial repeats
            ' the date check itself, so calling it again later does nothing.
            StartTrial()
        End If

        ' Background online check (fire and forget)
        If _license.Tier <> LicenseTier.Free Then
            ' The task is not awaited, so Init returns before verification finishes. _license may
            ' then be replaced later from a pool thread, and any exception is swallowed.
            Task.Run(Async Function()
                         Try
                             Await VerifyOnlineAsync()
                         Catch
                         End Try
                     End Function)
        End If
    End Sub

    ' ── Trial ─────────────────────────────────────────────────────────────────

    Public Shared Sub StartTrial()
        If _license.TrialStarted = Nothing Then
            ' Local time is kept here. SaveToLocalDb writes it in round-trip "o" format, which
            ' DateTime.TryParse reads back on load.
            _license.TrialStarted = DateTime.Now
            SaveToLocalDb()
        End If
    End Sub

    ' ── Feature gate ──────────────────────────────────────────────────────────

    Public Shared Function HasFeature(feature As String) As Boolean
        ' Matching is case-insensitive through ToLower, and a Nothing feature throws here. Any
        ' name not listed, such as "search", is allowed on every tier.
        Select Case feature.ToLower()
            Case "export", "enrichment", "stats", "unlimited_zones"
                ' Pro and any tier with a higher numeric enum value pass, because the test
                ' compares the enum's underlying numbers.
                Return _license.Tier >= LicenseTier.Pro OrElse _license.IsTrialActive
            Case "csv"
                Return _license.Tier >= LicenseTier.Pro OrElse _license.IsTrialActive
            Case Else
                Return True
        End Select
    End Function

    ' ── Local SQLite storage ──────────────────────────────────────────────────

    Private Shared Sub EnsureLocalTable()
        Try
            Using cmd = _db.GetConnection().CreateCommand()
                ' Id defaults to 1, and every read and write uses Id=1, so the table holds a
                ' single license row. The NOT NULL columns with empty defaults are why saves turn
                ' missing values into "".
                cmd.CommandText = "
                        CREATE TABLE IF NOT EXISTS License (
                            Id INTEGER PRIMARY KEY DEFAULT 1,
                            SerialKey TEXT NOT NULL DEFAULT '',
                            Email TEXT NOT NULL DEFAULT '',
                            Name TEXT NOT NULL DEFAULT '',
                            Tier INTEGER NOT NULL DEFAULT 0,
                            ExpiresAt TEXT NOT NULL DEFAULT '',
                            TrialStarted TEXT NOT NULL DEFAULT '',
                            MachineId TEXT NOT NULL DEFAULT ''
                        )"
                cmd.ExecuteNonQuery()
            End Using
        Catch
        End Try
    End Sub

    Private Shared Sub LoadFromLocalDb()
        Try
            Using cmd = _db.GetConnection().CreateCommand()
                cmd.CommandText = "SELECT SerialKey, Email, Name, Tier, ExpiresAt, TrialStarted, MachineId FROM License WHERE Id=1"
                ' If no row exists, _license keeps whatever it held before the call.
                Using r = cmd.ExecuteReader()
                    If r.Read() Then
                        _license = New LicenseInfo With {
                            .Key = r.GetString(0),
                            .Email = r.GetString(1),
                            .Name = r.GetString(2),
                            .Tier = CType(r.GetInt32(3), LicenseTier),
                            .MachineId = r.GetString(6)
                        }
                        ' Dates are filled only when the stored text parses. An empty or
                        ' unparseable string leaves the value LicenseInfo starts with.
                        Dim expStr = r.GetString(4)
                        Dim trialStr As String
                        Dim expDate As DateTime
                        If Not String.IsNullOrEmpty(expStr) AndAlso DateTime.TryParse(expStr, expDate) Then
                            _license.ExpiresAt = expDate
                        End If
                        trialStr = r.GetString(5)
                        Dim trialDate As DateTime
                        If Not String.IsNullOrEmpty(trialStr) AndAlso DateTime.TryParse(trialStr, trialDate) Then
                            _license.TrialStarted = trialDate
                        End If
                    End If
                End Using
            End Using
        Catch
            ' Any read failure, such as a missing column, falls back to a blank license, which
            ' leads Init to generate and save a new machine ID.
            _license = New LicenseInfo()
        End Try
    End Sub

    Private Shared Sub SaveToLocalDb()
        Try
            Using cmd = _db.GetConnection().CreateCommand()
                ' INSERT OR REPLACE on Id 1 overwrites the single row, so each save writes the
                ' whole in-memory license.
                cmd.CommandText = "INSERT OR REPLACE INTO License (Id, SerialKey, Email, Name, Tier, ExpiresAt, TrialStarted, MachineId) VALUES (1, @key, @email, @name, @tier, @exp, @trial, @machine)"
                cmd.Parameters.AddWithValue("@key", If(_license.Key, ""))
                cmd.Parameters.AddWithValue("@email", If(_license.Email, ""))
                cmd.Parameters.AddWithValue("@name", If(_license.Name, ""))
                cmd.Parameters.AddWithValue("@tier", CInt(_license.Tier))
                ' DateTime.MaxValue marks a license with no expiry and is stored as "". The loader
                ' skips an empty string, so ExpiresAt keeps its LicenseInfo starting value.
                cmd.Parameters.AddWithValue("@exp", If(_license.ExpiresAt < DateTime.MaxValue, _license.ExpiresAt.ToString("o"), ""))
                ' Nothing here is DateTime.MinValue, so an unset trial date is stored as "" rather
                ' than as a year-one timestamp.
                cmd.Parameters.AddWithValue("@trial", If(_license.TrialStarted > Nothing, _license.TrialStarted.ToString("o"), ""))
                cmd.Parameters.AddWithValue("@machine", If(_license.MachineId, ""))
                ' Failures are swallowed, so callers cannot tell whether the row was written.
                cmd.ExecuteNonQuery()
            End Using
        Catch
        End Try
    End Sub

    Private Shared Function GetMachineId() As String
        ' For example, a machine named WS01, user admin and 8 processors give the raw string
        ' "WS01admin8". Renaming the machine or the user, or changing the processor count, changes
        ' the ID.
        Dim raw = Environment.MachineName & Environment.UserName & Environment.ProcessorCount.ToString()
        ' BitConverter yields uppercase hex pairs separated by dashes. Removing the dashes leaves
        ' 64 characters, and keeping the first 16 keeps the first 8 bytes of the hash.
        Return BitConverter.ToString(SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(raw))).Replace("-", "").Substring(0, 16)
    End Function

    ' ── Online API calls ──────────────────────────────────────────────────────

    Public Shared Async Function DeactivateAsync() As Task(Of Tuple(Of Boolean, String))
        ' Checked before any connection is opened, so with no key the database is never contacted.
        If String.IsNullOrEmpty(_license.Key) Then Return Tuple.Create(False, "No license to deactivate.")

        Try
            Using conn As New SqlConnection(SQL_CONNECTION)
                Await conn.OpenAsync()
                Using cmd As New SqlCommand("ZSP_DeactivateKey", conn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@SerialKey", _license.Key)
                    cmd.Parameters.AddWithValue("@MachineId", _license.MachineId)
                    Using r As SqlDataReader = Await cmd.ExecuteReaderAsync()
                        If Await r.ReadAsync() Then
                            ' The stored procedure's first row must carry Success and Message
                            ' columns, and only Success = 1 counts as success.
                            Dim success = r.GetInt32(r.GetOrdinal("Success")) = 1
                            Dim msg = r.GetString(r.GetOrdinal("Message"))
                            If success Then
                                ' Clears key, tier and dates but keeps a machine ID, so the next
                                ' Init does not need to generate one.
                                _license = New LicenseInfo With {.MachineId = GetMachineId()}
                                SaveToLocalDb()
                            End If
                            Return Tuple.Create(success, msg)
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' Every exception type, not only SQL errors, is reported with the "Connection error"
            ' prefix.
            Return Tuple.Create(False, "Connection error: " & ex.Message)
        End Try
        ' Reached only when the procedure returns no rows.
        Return Tuple.Create(False, "Unknown error.")
    End Function

    Public Shared Async Function ActivateAsync(key As String, email As String, name As String) As Task(Of Tuple(Of Boolean, String))
        ' Normalizing first lets input such as " zsppro-abc " pass the prefix check as
        ' "ZSPPRO-ABC". The key must not be Nothing, because this line runs outside the Try.
        key = key.Trim().ToUpper()
        ' The freshly computed ID, not the stored one, is sent to the server and kept on success.
        Dim machineId = GetMachineId()

        ' Validate format
        If Not key.StartsWith("ZSPPRO-") AndAlso
           Not key.StartsWith("ZSPBIZ-") AndAlso
           Not key.StartsWith("ZSPENT-") Then
            ' Rejected locally without contacting the database.
            Return Tuple.Create(False, "Invalid key format.")
        End If

        Try
            Using conn As New SqlConnection(SQL_CONNECTION)
                Await conn.OpenAsync()
                Using cmd As New SqlCommand("ZSP_ActivateKey", conn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@SerialKey", key)
                    cmd.Parameters.AddWithValue("@MachineId", machineId)
                    cmd.Parameters.AddWithValue("@Name", If(name, ""))
                    cmd.Parameters.AddWithValue("@Email", If(email, ""))
                    Using r As SqlDataReader = Await cmd.ExecuteReaderAsync()
                        If Await r.ReadAsync() Then
                            Dim success = r.GetInt32(r.GetOrdinal("Success")) = 1
                            Dim msg = r.GetString(r.GetOrdinal("Message"))
                            If success Then
                                Dim tier = CType(r.GetInt32(r.GetOrdinal("Tier")), LicenseTier)
                                ' A NULL expiry means the key never expires. It is held as
                                ' DateTime.MaxValue, which SaveToLocalDb writes as "".
                                Dim expiresAt = If(r.IsDBNull(r.GetOrdinal("ExpiresAt")), DateTime.MaxValue,
                                                          r.GetDateTime(r.GetOrdinal("ExpiresAt")))
                                ' Replaces the whole license, so the previous trial date is not
                                ' carried over.
                                _license = New LicenseInfo With {
                                    .Key = key,
                                    .Email = email,
                                    .Name = name,
                                    .Tier = tier,
                                    .ExpiresAt = expiresAt,
                                    .MachineId = machineId
                                }
                                SaveToLocalDb()
                                Return Tuple.Create(True, msg)
                            End If
                            ' When a row comes back with Success other than 1, the server's
                            ' message is returned unchanged.
                            Return Tuple.Create(False, msg)
                        End If
                    End Using
                End Using
            End Using
        Catch ex As SqlException
            ' SqlException is caught first, so database failures get the "Connection error" prefix
            ' and all other exceptions get "Error".
            Return Tuple.Create(False, "Connection error: " & ex.Message)
        Catch ex As Exception
            Return Tuple.Create(False, "Error: " & ex.Message)
        End Try
        ' Reached only when the procedure returns no rows.
        Return Tuple.Create(False, "Unknown error.")
    End Function

    Public Shared Async Function VerifyOnlineAsync() As Task
        ' Free or keyless licenses are never sent for verification.
        If String.IsNullOrEmpty(_license.Key) OrElse _license.Tier = LicenseTier.Free Then Return
        Try
            Using conn As New SqlConnection(SQL_CONNECTION)
                Await conn.OpenAsync()
                Using cmd As New SqlCommand("ZSP_VerifyKey", conn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@SerialKey", _license.Key)
                    ' Sends the stored ID, while the reset below recomputes it from the current
                    ' environment.
                    cmd.Parameters.AddWithValue("@MachineId", _license.MachineId)
                    Using r As SqlDataReader = Await cmd.ExecuteReaderAsync()
                        ' Only an explicit non-1 Success revokes the license. No row, a connection
                        ' failure or any other exception leaves the current license in place.
                        If Await r.ReadAsync() AndAlso Not (r.GetInt32(r.GetOrdinal("Success")) = 1) Then
                            ' This is the same reset as a successful deactivation: a blank license
                            ' with a freshly computed machine ID, persisted locally.
                            _license = New LicenseInfo With {.MachineId = GetMachineId()}
                            SaveToLocalDb()
                        End If
                    End Using
                End Using
            End Using
        Catch
        End Try
    End Function

End Class
