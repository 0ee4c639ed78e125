Imports System.IO
Imports System.Reflection
Imports Mono.Data.Sqlite

''' <summary>Makes the tests' databases from the schema in src/Schema and calls private members.</summary>
Public Module Databases
    ''' <summary>Creates a database file from a schema (DDB or Installed) and runs the statements on it.</summary>
    Public Function Create(ByVal file As String, ByVal schema As String, ByVal ParamArray statements As String()) As String
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        Using c As New SqliteConnection("Data Source=" & file)
            c.Open()
            Dim sql As String = IO.File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Schema", schema & ".sql"))
            Using cmd As New SqliteCommand(sql & String.Join(";", statements), c)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Return file
    End Function

    ''' <summary>A DDB file in a folder of its own below the stand-in's data folder.</summary>
    Public Function CreateDDB(ByVal folder As String, ByVal ParamArray statements As String()) As String
        Return Create(Path.Combine(StandIn.Folder, folder, "parts.mdf"), "DDB", statements)
    End Function

    ''' <summary>Attaches DDB files to the stand-in under their normalized names, as the host does.</summary>
    Public Function Attach(ByVal ParamArray files As String()) As List(Of String)
        For Each file As String In files
            Using c As New SqlClient.SqlConnection("Data Source=" & SMAP6.Base.DB.Executive.Access.GetLocalDbConnVersion() & ";AttachDbFilename=" & file &
                                                   ";Initial Catalog=" & SMAP6.Base.DB.Executive.LocalDbSupport.GetNormalizedNameFromPath(file) & ";Integrated Security=True")
                c.Open()
            End Using
        Next
        Return New List(Of String)(files)
    End Function

    ''' <summary>An installed database, found by the stand-in in its data folder under that name.</summary>
    Public Function CreateInstalled(ByVal name As String, ByVal ParamArray statements As String()) As String
        Create(Path.Combine(StandIn.Folder, name & ".mdf"), "Installed", statements)
        Return name
    End Function

    ''' <summary>The first column of every row a query gives on a database file.</summary>
    Public Function Query(ByVal file As String, ByVal sql As String) As List(Of String)
        Dim values As New List(Of String)
        Using c As New SqliteConnection("Data Source=" & file)
            c.Open()
            Using cmd As New SqliteCommand(sql, c)
                Using r As SqliteDataReader = cmd.ExecuteReader()
                    While r.Read()
                        values.Add(Convert.ToString(r(0)))
                    End While
                End Using
            End Using
        End Using
        Return values
    End Function

    Public Function CallPrivate(ByVal target As Object, ByVal name As String, ByVal ParamArray args As Object()) As Object
        Return target.GetType().GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(target, args)
    End Function
End Module
