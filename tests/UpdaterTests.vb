Imports System.Data.SqlClient
Imports System.IO
Imports SMAP6.Base
Imports SMAP6.Base.DB.Executive
Imports SMAP6.SmartInstaller
Imports CatToInstal = SMAP6.SmartInstaller.SmartInstallerDB.CatToInstal

''' <summary>
''' Drives Updater against attached DDB files and an installed database, then checks the resulting
''' rows, log file and file bytes. Installed creates two databases with identical content: the one
''' named in Settings.DBName, which the assertions read, and an 'xse219_' twin from which
''' SmartInstallerDB takes the installed state. Install runs the private CheckDDBContent, which
''' attaches the DDBs, then builds a SmartInstallerDB, sets each category's action through
''' SetAsUpdateDoes and calls the private Instalation. InstalledRows reads results straight from the
''' .mdf file with SQLite. Settings is assigned through its type, so tests that install set it in
''' Installed before anything else.
''' </summary>
<Collection("stand-in")>
Public Class UpdaterTests
    ''' <summary>
    ''' Host and port of the shared server, taken from the variable set by the StandIn fixture.
    ''' </summary>
    Private Shared ReadOnly Server As String = Environment.GetEnvironmentVariable("SMARTINSTALLER_SQLSERVER")

    ''' <summary>
    ''' Alpha holds A1 (latest change 3, file alpha.par) and A2 (file missing.par), and Upd holds U1
    ''' with changes 1 and 2. Each test writes only the part files it wants found beside the DDB.
    ''' </summary>
    Private Shared Function DeliveredDDB(ByVal folder As String) As String
        Return CreateDDB(folder,
            "INSERT INTO Categories VALUES (1,'C-A','Alpha','1'),(2,'C-U','Upd','1')",
            "INSERT INTO Documents VALUES (1,1,'A1',3,1,1),(2,1,'A2',2,2,2),(3,2,'U1',2,3,3)",
            "INSERT INTO PartNames VALUES (1,'Alpha one'),(2,'Alpha two'),(3,'Upd one')",
            "INSERT INTO Changes VALUES (1,1,3),(2,1,2),(3,1,1),(3,2,2)",
            "INSERT INTO ChangeList VALUES (1,'New',1),(2,'Changed',2)",
            "INSERT INTO Filenames VALUES (1,'alpha.par'),(2,'missing.par'),(3,'upd.par')",
            "INSERT INTO DBconfig VALUES (2)")
    End Function

    ''' <summary>The installed database and the source of its state ("xse219_" name), both alike.</summary>
    Private Shared Sub Installed(ByVal name As String, ByVal ParamArray statements As String())
        ' Install and InstalledRows both read Settings.DBName, so this must run before them.
        Settings.DBServer = Server
        Settings.DBName = CreateInstalled(name, statements)
        ' The twin gets the same statements, so both match until a test edits one of them, as the
        ' remove test does.
        CreateInstalled("xse219_" & name, statements)
    End Sub

    ''' <summary>Sets each category's action as Updater.Update does for that type.</summary>
    Private Shared Sub SetAsUpdateDoes(ByVal oDB As SmartInstallerDB, ByVal type As CatToInstal)
        For Each c As SmartInstallerDB.Category In oDB.Categories.Values
            ' SetByUser and CancelGenerated are reset on every category, whether or not it is
            ' taken.
            c.SetByUser = True
            c.CancelGenerated = False
            ' Example: with Update, Upd in the update test is both delivered and installed and
            ' gets Update, while Alpha, which is only delivered, gets NoChange.
            Dim take As Boolean = If(type = CatToInstal.Remove, c.Installed, If(type = CatToInstal.UpdateAdd, c.Delivered, c.Delivered And c.Installed))
            c.InstallationType = If(take, type, CatToInstal.NoChange)
        Next
    End Sub

    ''' <summary>Attaches the DDBs and runs the installation behind the licence check, as Update does.</summary>
    Private Shared Function Install(ByVal type As CatToInstal, ByVal logFile As String, ByVal ParamArray ddbs As String()) As Boolean
        ' The installed-state name is the 'xse219_' twin, the same one the SmartInstallerDB below
        ' reads.
        Dim updater As New Updater(ddbs.ToList(), "xse219_" & Settings.DBName, logFile)
        ' CheckDDBContent is what attaches the DDB files, so it must run before the
        ' SmartInstallerDB that reads them is built.
        Assert.True(CBool(CallPrivate(updater, "CheckDDBContent")))
        Dim oDB As New SmartInstallerDB(ddbs.ToList(), Server, "xse219_" & Settings.DBName, "", "")
        SetAsUpdateDoes(oDB, type)
        ' Assigning to the function name sets the result without returning, so oDB is still
        ' disposed afterwards.
        Install = CBool(CallPrivate(updater, "Instalation", oDB))
        oDB.Dispose()
    End Function

    Private Shared Function InstalledRows(ByVal sql As String) As List(Of String)
        ' Opens the installed database file created by Installed directly with SQLite, not through
        ' the server.
        Return Query(Path.Combine(StandIn.Folder, Settings.DBName & ".mdf"), sql)
    End Function

    <Fact>
    Public Sub EveryUpdateIsRefusedWithoutLicenceAndChangesNothing()
        Dim ddb As String = DeliveredDDB("refused")
        Installed("refused", "INSERT INTO Categories VALUES (2,'C-U','Upd','1')", "INSERT INTO Documents VALUES (1,2,'U1','1','Upd one',3,'/u','/u',0)")
        ' The DDB, the installed database and its twin are byte-compared before and after, so any
        ' write by a refused call fails the test.
        Dim files As String() = {ddb, Path.Combine(StandIn.Folder, "refused.mdf"), Path.Combine(StandIn.Folder, "xse219_refused.mdf")}
        Dim before As List(Of Byte()) = files.Select(Function(f) File.ReadAllBytes(f)).ToList()
        Dim updater As New Updater(New List(Of String) From {ddb})
        Assert.False(updater.UpdateNew())
        Assert.False(updater.UpdateAll())
        Assert.False(updater.AddAndUpdateAll())
        Assert.False(updater.Update(CatToInstal.Remove))
        For i As Integer = 0 To files.Length - 1
            Assert.Equal(before(i), File.ReadAllBytes(files(i)))
        Next
    End Sub

    <Fact>
    Public Sub UpdateAddRegistersDeliveredDocumentsWhosePartFilesExistAndLogsThem()
        Dim ddb As String = DeliveredDDB("add")
        ' alpha.par is written beside the DDB but missing.par, A2's file, is not, so A2 must be
        ' neither registered nor logged.
        Dim alpha As String = Path.Combine(Path.GetDirectoryName(ddb), "alpha.par")
        File.WriteAllText(alpha, "part")
        ' A second DDB in a folder of its own: its part file is found there.
        Dim second As String = CreateDDB("add-second", "INSERT INTO Categories VALUES (1,'C-B','Beta','1')", "INSERT INTO Documents VALUES (1,1,'B1',1,4,1)",
            "INSERT INTO PartNames VALUES (1,'Beta one')", "INSERT INTO Filenames VALUES (4,'beta.par')", "INSERT INTO DBconfig VALUES (2)")
        Dim beta As String = Path.Combine(Path.GetDirectoryName(second), "beta.par")
        File.WriteAllText(beta, "part")
        ' The installed side starts with no rows, so every document comes from the DDBs.
        Installed("add")
        Dim log As String = Path.Combine(StandIn.Folder, "add.log")

        Assert.True(Install(CatToInstal.UpdateAdd, log, ddb, second))
        ' A1's row has version 3 from its Changes row, the same path as source and file path, and
        ' status 0.
        Assert.Equal({"A1|3|" & alpha & "|" & alpha & "|0"}, InstalledRows("SELECT aGUID || '|' || version || '|' || SourceFilePath || '|' || FilePath || '|' || Status FROM Documents WHERE id_cat IN (SELECT id_cat FROM Categories WHERE aGUID = 'C-A')"))
        Assert.Equal({"B1|" & beta}, InstalledRows("SELECT aGUID || '|' || FilePath FROM Documents WHERE aGUID = 'B1'"))
        Assert.Equal({"A1"}, InstalledRows("SELECT aGUID FROM Documents, lngDoc WHERE Documents.id_doc = lngDoc.id_doc AND aGUID LIKE 'A%'"))
        ' Upd, whose upd.par is not written in this test, is not expected among the branches.
        Assert.Equal({"Alpha", "Beta"}, InstalledRows("SELECT branch FROM Categories ORDER BY branch"))
        Assert.Contains("A1", File.ReadAllText(log))
        Assert.DoesNotContain("A2", File.ReadAllText(log))
    End Sub

    <Fact>
    Public Sub UpdateReplacesAnInstalledDocumentWithANewerDeliveredChange()
        Dim ddb As String = DeliveredDDB("update")
        Dim upd As String = Path.Combine(Path.GetDirectoryName(ddb), "upd.par")
        File.WriteAllText(upd, "part")
        ' Installed U1 is at version '1' under /old/upd.par with one lngDoc row, while the DDB's
        ' later change for U1 carries 2.
        Installed("update", "INSERT INTO Categories VALUES (5,'C-U','Upd','1')", "INSERT INTO Documents VALUES (1,5,'U1','1','Upd one',3,'/old/upd.par','/old/upd.par',0)", "INSERT INTO lngDoc VALUES (1,1)")

        Assert.True(Install(CatToInstal.Update, Nothing, ddb))
        Assert.Equal({"U1|2|" & upd}, InstalledRows("SELECT aGUID || '|' || version || '|' || FilePath FROM Documents"))
        ' Replacing U1 keeps a single lngDoc row rather than adding a second one.
        Assert.Equal({"1"}, InstalledRows("SELECT COUNT(*) FROM lngDoc"))
    End Sub

    <Fact>
    Public Sub RemoveDeletesInstalledDocumentsByGUIDAndVersionAndEmptiedCategoriesGo()
        ' The DDB shares no category with the installed side, since Remove in SetAsUpdateDoes
        ' takes installed categories only.
        Dim ddb As String = CreateDDB("remove", "INSERT INTO Categories VALUES (1,'C-X','Other','1')", "INSERT INTO DBconfig VALUES (1)")
        Dim state As String() = {"INSERT INTO Categories VALUES (1,'C-R','Rem','1'),(2,'C-E','Emptied','1')",
                                 "INSERT INTO Documents VALUES (1,1,'R1','1.0.2','R one',1,'a','a',0),(2,1,'R2','3','R two',1,'a','a',0),(3,2,'R3','1','R three',1,'a','a',0)",
                                 "INSERT INTO lngDoc VALUES (1,1),(2,1),(3,1)"}
        Installed("remove", state)
        ' The installed database holds R2 in another version than the state read: that one stays.
        Query(Path.Combine(StandIn.Folder, "remove.mdf"), "UPDATE Documents SET version = '4' WHERE aGUID = 'R2'")

        ' R1 has the dotted version '1.0.2' in both databases and is still expected to be removed,
        ' along with R3.
        Assert.True(Install(CatToInstal.Remove, Nothing, ddb))
        ' Emptied categories are cleared by this separate call after Instalation, with Init first.
        ' Emptied held only R3 and goes, while Rem keeps R2.
        DB.Executive.MSSQL.Init()
        DB.DBCat.RemoveEmptyCats()
        Assert.Equal({"R2"}, InstalledRows("SELECT aGUID FROM Documents"))
        ' Only R2's lngDoc row, id 2, remains.
        Assert.Equal({"2"}, InstalledRows("SELECT id_doc FROM lngDoc"))
        Assert.Equal({"C-R"}, InstalledRows("SELECT aGUID FROM Categories"))
    End Sub

    <Fact>
    Public Sub InstalationFailsWhenTheDDBFolderIsGone()
        Dim file As String = DeliveredDDB("gone")
        ' This path lies in 'gone-folder', which is never created. It only supplies the database
        ' name under which the real DDB file is attached.
        Dim ddb As String = Path.Combine(StandIn.Folder, "gone-folder", "parts.mdf")
        Installed("gone")
        ' The DDB was attached from a folder that has since gone.
        Using c As New SqlConnection("Data Source=" & Server & ";AttachDbFilename=" & file & ";Initial Catalog=" & LocalDbSupport.GetNormalizedNameFromPath(ddb) & ";Integrated Security=True")
            c.Open()
        End Using
        ' SmartInstallerDB and Updater both get the nonexistent path, so the attached database is
        ' found by its name while that path's folder does not exist.
        Dim oDB As New SmartInstallerDB(New List(Of String) From {ddb}, Server, "xse219_gone", "", "")
        SetAsUpdateDoes(oDB, CatToInstal.UpdateAdd)
        ' CheckDDBContent is not called here, so the attachment made above stands, and Instalation
        ' is expected to report failure.
        Assert.False(CBool(CallPrivate(New Updater(New List(Of String) From {ddb}, "xse219_gone"), "Instalation", oDB)))
        oDB.Dispose()
    End Sub

    <Fact>
    Public Sub CheckDDBContentAttachesEachDDBAfterDetachingAnotherFileOfItsName()
        Dim other As String = CreateDDB("attach-other", "INSERT INTO Categories VALUES (1, 'CAT-OLD', 'Old', '1')", "INSERT INTO DBconfig VALUES (1)")
        Dim ddb As String = CreateDDB("attach", "INSERT INTO Categories VALUES (1, 'CAT-NEW', 'New', '1')", "INSERT INTO DBconfig VALUES (2)")
        ' The other file is attached under the name derived from ddb's path, so a database with
        ' that name already exists but holds CAT-OLD and version 1.
        Using c As New SqlConnection("Data Source=" & Server & ";AttachDbFilename=" & other & ";Initial Catalog=" & LocalDbSupport.GetNormalizedNameFromPath(ddb) & ";Integrated Security=True")
            c.Open()
        End Using

        ' After CheckDDBContent, the categories and version read are ddb's own (New and 2), not
        ' those of the file attached first.
        Assert.True(CBool(CallPrivate(New Updater(New List(Of String) From {ddb}), "CheckDDBContent")))
        Dim oDB As New SmartInstallerDB(New List(Of String) From {ddb}, Server, CreateInstalled("attach"), "", "")
        Assert.Equal(New Object() {"New"}, oDB.Categories.Keys)
        Assert.Equal(2, oDB.DeliveredVersion.ToInteger)
        oDB.Dispose()

        Dim missing As String = Path.Combine(StandIn.Folder, "missing", "parts.mdf")
        ' A path whose file was never created makes CheckDDBContent return False.
        Assert.False(CBool(CallPrivate(New Updater(New List(Of String) From {missing}), "CheckDDBContent")))
    End Sub
End Class
