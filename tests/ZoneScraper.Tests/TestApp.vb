Imports System.Reflection

' The program keeps shared state (the licence, the database file beside it), so tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Starts the main program the way Program does and reaches into it where a job has no public door.</summary>
Public Module TestApp
    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.Public

    ''' <summary>Deletes the program's database, so the next start is a first start.</summary>
    Public Sub ResetDatabase()
        For Each f In {"ZoneScraperPro.db", "ZoneScraperPro.db-wal", "ZoneScraperPro.db-shm"}
            IO.File.Delete(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, f))
        Next
        ' A new process would start with no licence in memory; LicenseService keeps the last one read.
        GetType(LicenseService).GetField("_license", Flags).SetValue(Nothing, New LicenseInfo())
    End Sub

    ''' <summary>Builds the main form as Program does, on a fresh database unless told otherwise.</summary>
    Public Function StartForm(Optional fresh As Boolean = True) As FormMain
        If Environment.GetEnvironmentVariable("ZSP_UPDATE_URL") Is Nothing Then Environment.SetEnvironmentVariable("ZSP_UPDATE_URL", UpdateTests.VersionUrl)
        If fresh Then ResetDatabase()
        Return New FormMain()
    End Function

    ''' <summary>Closes the form's database as its closing code does, then the form.</summary>
    Public Sub Finish(form As FormMain)
        GetField(Of SQLiteService)(form, "_db")?.Dispose()
        ' The filter's timer is not one of the form's controls; stopped here, it can't tick into a later test.
        GetField(Of Timer)(form, "_filterTimer")?.Stop()
        form.Dispose()
    End Sub

    Public Function CallPrivate(target As Object, name As String, ParamArray args As Object()) As Object
        Return target.GetType().GetMethod(name, Flags).Invoke(target, args)
    End Function

    Public Function GetField(Of T)(target As Object, name As String) As T
        Return CType(target.GetType().GetField(name, Flags).GetValue(target), T)
    End Function

    Public Sub SetField(target As Object, name As String, value As Object)
        target.GetType().GetField(name, Flags).SetValue(target, value)
    End Sub

    ''' <summary>Runs the action, closing every modal window it opens (message boxes, dialogs), or
    ''' answering it with the button whose text is answer; gives back the text of each one.</summary>
    Public Function DismissDialogs(action As Action, Optional answer As String = Nothing) As List(Of String)
        Dim seen As New List(Of String)()
        Dim timer As New Timer With {.Interval = 300}
        AddHandler timer.Tick, Sub()
                                   For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(w) w.Modal).ToList()
                                       seen.Add(f.Text & " | " & String.Join(" | ", f.Controls.Cast(Of Control)().Select(Function(c) c.Text)))
                                       Dim btn = f.Controls.OfType(Of Button)().FirstOrDefault(Function(b) b.Text.Replace("&", "") = answer)
                                       If btn IsNot Nothing Then btn.PerformClick() Else f.Close()
                                   Next
                               End Sub
        timer.Start()
        Try
            action()
        Finally
            timer.Stop()
            timer.Dispose()
        End Try
        Return seen
    End Function
End Module
