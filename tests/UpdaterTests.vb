Imports System.Data.SqlClient
Imports System.IO
Imports SMAP6.Base.DB.Executive
Imports SMAP6.SmartInstaller

<Collection("stand-in")>
Public Class UpdaterTests
    Private Shared ReadOnly Server As String = Environment.GetEnvironmentVariable("SMARTINSTALLER_SQLSERVER")

    <Fact>
    Public Sub UpdateAllIsRefusedWithoutLicence()
        Assert.False(New Updater(New List(Of String)).UpdateAll())
    End Sub

    <Fact>
    Public Sub CheckDDBContentAttachesEachDDBAfterDetachingAnotherFileOfItsName()
        Dim other As String = CreateDDB("attach-other", "INSERT INTO Categories VALUES (1, 'CAT-OLD', 'Old', '1')", "INSERT INTO DBconfig VALUES (1)")
        Dim ddb As String = CreateDDB("attach", "INSERT INTO Categories VALUES (1, 'CAT-NEW', 'New', '1')", "INSERT INTO DBconfig VALUES (2)")
        Using c As New SqlConnection("Data Source=" & Server & ";AttachDbFilename=" & other & ";Initial Catalog=" & LocalDbSupport.GetNormalizedNameFromPath(ddb) & ";Integrated Security=True")
            c.Open()
        End Using

        Assert.True(CBool(CallPrivate(New Updater(New List(Of String) From {ddb}), "CheckDDBContent")))
        Dim oDB As New SmartInstallerDB(New List(Of String) From {ddb}, Server, CreateInstalled("attach"), "", "")
        Assert.Equal(New Object() {"New"}, oDB.Categories.Keys)
        Assert.Equal(2, oDB.DeliveredVersion.ToInteger)
        oDB.Dispose()

        Dim missing As String = Path.Combine(StandIn.Folder, "missing", "parts.mdf")
        Assert.False(CBool(CallPrivate(New Updater(New List(Of String) From {missing}), "CheckDDBContent")))
    End Sub
End Class
