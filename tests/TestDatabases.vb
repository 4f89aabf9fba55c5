Imports System.IO
Imports System.Reflection
Imports Mono.Data.Sqlite

''' <summary>
''' Databases made from stubs/data in a folder of the tests' own, joined as the program joins them,
''' and MainForm driven as a person would, with its message boxes answered.
''' </summary>
Friend Module TestDatabases

    Friend ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "callaLor-tests-" & Process.GetCurrentProcess().Id)

    ''' <summary>
    ''' Fresh databases from stubs/data, registered as MainForm's constructor registers them.
    ''' </summary>
    Friend Sub Reset()
        Directory.CreateDirectory(Folder)
        AppDomain.CurrentDomain.SetData("DataDirectory", Folder)
        For Each script As String In Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data"), "*.sql")
            Dim file As String = DbFile(Path.GetFileNameWithoutExtension(script))
            IO.File.Delete(file)
            Sql(file, IO.File.ReadAllText(script))
        Next
        CApplicationManager.Initialize()
        Dim manager As CDatabaseManager = CDatabaseManager.Create()
        manager.InitConfig()
        manager.Init("", "")
    End Sub

    Friend Function DbFile(name As String) As String
        Return Path.Combine(Folder, name & ".accdb")
    End Function

    ''' <summary>
    ''' Runs SQL on a database file directly, past the program, and gives the first value.
    ''' </summary>
    Friend Function Sql(file As String, text As String) As Object
        Using conn As New SqliteConnection("Data Source=" & file)
            conn.Open()
            Using cmd As New SqliteCommand(text, conn)
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Runs an action while a timer answers each message box that it opens, in turn, with the answers
    ''' given and OK after them; under Mono a message box is an open form. Gives the boxes' texts.
    ''' </summary>
    Friend Function Answering(action As Action, ParamArray answers As DialogResult()) As List(Of String)
        Dim texts As New List(Of String)
        Dim pending As New Queue(Of DialogResult)(answers)
        Using timer As New Timer() With {.Interval = 20}
            AddHandler timer.Tick,
                Sub()
                    For Each box As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) Not TypeOf f Is MainForm).ToList()
                        Dim fields = box.GetType().GetFields(BindingFlags.Instance Or BindingFlags.NonPublic).Where(Function(f) f.FieldType Is GetType(String))
                        texts.Add(String.Join(" ", fields.Select(Function(f) f.GetValue(box))))
                        box.DialogResult = If(pending.Count > 0, pending.Dequeue(), DialogResult.OK)
                    Next
                End Sub
            timer.Start()
            action()
        End Using
        Return texts
    End Function

End Module
