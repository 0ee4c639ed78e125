' The example: a short console program that does the host's part. It sets the host's settings from
' the environment and runs one command of the library on the DDB files it is given.
Imports System.Data.SqlClient
Imports System.IO
Imports SMAP6.Base
Imports SMAP6.Base.DB.Executive

Module Program
    Private Const Usage As String =
        "usage: Example.exe update-new|update-all|add-update-all|remove <ddb.mdf>..." & vbLf &
        "       Example.exe categories [--docs] <ddb.mdf>..." & vbLf &
        "       Example.exe query <text> <ddb.mdf>..." & vbLf &
        "environment: SMARTINSTALLER_SQLSERVER (the server), SMARTINSTALLER_DB (the installed database)," & vbLf &
        "             SMARTINSTALLER_USER, SMARTINSTALLER_PASSWORD (an SQL login, for a server not on this machine)"

    Function Main(ByVal args As String()) As Integer
        Settings.DBServer = Environment.GetEnvironmentVariable("SMARTINSTALLER_SQLSERVER")
        Settings.DBName = Environment.GetEnvironmentVariable("SMARTINSTALLER_DB")
        Settings.DBServerUser = Environment.GetEnvironmentVariable("SMARTINSTALLER_USER")
        Settings.DBServerPwd = Environment.GetEnvironmentVariable("SMARTINSTALLER_PASSWORD")
        Dim rest As New List(Of String)(args.Skip(1))
        Dim docs As Boolean = rest.Remove("--docs")
        Dim text As String = Nothing
        If args.Length > 0 AndAlso args(0) = "query" AndAlso rest.Count > 0 Then
            text = rest(0)
            rest.RemoveAt(0)
        End If
        Dim ddbs As List(Of String) = rest.Select(Function(f) Path.GetFullPath(f)).ToList()
        If ddbs.Count = 0 Then
            Console.Error.WriteLine(Usage)
            Return 1
        End If

        Select Case args(0)
            Case "update-new" : Console.WriteLine("UpdateNew: " & New Updater(ddbs).UpdateNew())
            Case "update-all" : Console.WriteLine("UpdateAll: " & New Updater(ddbs).UpdateAll())
            Case "add-update-all" : Console.WriteLine("AddAndUpdateAll: " & New Updater(ddbs).AddAndUpdateAll())
            Case "remove" : Console.WriteLine("Update(Remove): " & New Updater(ddbs).Update(SmartInstallerDB.CatToInstal.Remove))
            Case "categories", "query"
                For Each ddb As String In ddbs
                    Using c As New SqlConnection("Data Source=" & Access.GetLocalDbConnVersion() & ";AttachDbFilename=" & ddb & ";Initial Catalog=" & LocalDbSupport.GetNormalizedNameFromPath(ddb) & ";Integrated Security=True")
                        LocalDbSupport.TryConnWithSqlLocalDB(c, False)
                    End Using
                Next
                Dim oDB As New SmartInstallerDB(ddbs, Settings.DBServer, Settings.DBName, Settings.DBServerUser, Settings.DBServerPwd)
                If text IsNot Nothing Then
                    For Each found As SmartInstallerDB.Document In oDB.QueryDocs(text, False, False).Keys
                        Console.WriteLine(String.Join(vbTab, found.CategoryGUID, found.GUID, found.Partname, found.VersionInstalled))
                    Next
                Else
                    Console.WriteLine("DeliveredVersion " & oDB.DeliveredVersion.ToInteger & ", EmptyDBOrFreeContent " & oDB.EmptyDBOrFreeContent &
                                      ", AllDocsCount " & oDB.AllDocsCount & ", NewDocsCount " & oDB.NewDocsCount)
                    For Each cat As SmartInstallerDB.Category In oDB.Categories.Values
                        Console.WriteLine(String.Join(vbTab, cat.Branch, cat.GUID, "Delivered " & cat.Delivered, "Installed " & cat.Installed,
                                                      "ForUpdate " & cat.ForUpdate, "HasInvalidPart " & cat.HasInvalidPart))
                        If docs Then
                            cat.LoadDocs(True)
                            For Each doc As SmartInstallerDB.Document In cat.Documents.Values
                                Console.WriteLine(String.Join(vbTab, "", doc.GUID, doc.Partname, "Delivered " & doc.Delivered, "Installed " & doc.Installed,
                                                              "VersionInstalled " & doc.VersionInstalled, "Invalid " & doc.Invalid, "Generated " & doc.Generated,
                                                              "Multipar " & doc.Multiparname, "InstalledMultipar " & doc.InstalledMultipar))
                            Next
                        End If
                    Next
                End If
                oDB.Dispose()
            Case Else
                Console.Error.WriteLine(Usage)
                Return 1
        End Select
        Return 0
    End Function
End Module
