Imports SMAP6.SmartInstaller

''' <summary>
''' Checks how SmartInstallerDB combines attached DDB files with an installed database into
''' categories, documents, a delivered version and counts. MainDB builds the fixture for most tests:
''' it creates a DDB and an installed database from the schema scripts, attaches the DDB and any
''' extra ones after it, and constructs a SmartInstallerDB over them. Tests read categories through
''' Cat and dispose the object at the end. The class shares the StandIn collection fixture, so the
''' server process and its data folder exist before any database is created.
''' </summary>
<Collection("stand-in")>
Public Class SmartInstallerDBTests
    ''' <summary>
    ''' Host and port of the shared server, read from the variable that the StandIn fixture's
    ''' constructor sets before this class is first used.
    ''' </summary>
    Private Shared ReadOnly Server As String = Environment.GetEnvironmentVariable("SMARTINSTALLER_SQLSERVER")

    ''' <summary>A DDB and an installed database that between them hold every kind of category.</summary>
    Private Shared Function MainDB(ByVal name As String, ByVal ParamArray more As String()) As SmartInstallerDB
        ' Each branch gets a different shape. D3, the only AllInvalid document, D4 in SomeInvalid
        ' and D11 in Both carry change 100, the 'Invalid' ChangeList entry. D1 has a later change
        ' (5) above its first (4).
        Dim ddb As String = CreateDDB(name,
            "INSERT INTO Categories VALUES (1,'C-BOTH','Both','1'),(2,'C-DEL','DeliveredOnly','1'),(3,'C-ALLINV','AllInvalid','1'),(4,'C-SOMEINV','SomeInvalid','1'),(5,'C-EQ','Equal','1'),(6,'C-DOT','Dotted','1')",
            "INSERT INTO Documents VALUES (1,1,'D1',5,1,1),(2,2,'D2',1,2,2),(3,3,'D3',1,1,3),(4,4,'D4',1,1,4),(5,4,'D5',1,1,5),(6,5,'D6',3,1,6),(7,6,'D7',10204,1,7),(11,1,'D11',2,0,11)",
            "INSERT INTO PartNames VALUES (1,'Bolt M6'),(2,'Nut M6'),(3,'Old'),(4,'Washer'),(5,'Pin'),(6,'Screw'),(7,'Rivet'),(11,'Bolt M8')",
            "INSERT INTO Changes VALUES (1,1,4),(1,2,5),(2,1,1),(3,100,1),(4,100,1),(5,1,1),(6,1,3),(7,1,10204),(11,100,2)",
            "INSERT INTO ChangeList VALUES (1,'New',1),(2,'Changed',2),(100,'Invalid',3)",
            "INSERT INTO Filenames VALUES (1,'bolts.par'),(2,'nuts.par')",
            "INSERT INTO DBconfig VALUES (7)")
        ' The installed side shares Both, Equal and Dotted with the DDB, adds InstalledOnly and
        ' Generated, and lacks the other branches. Its last Documents column flags D13, D9 and
        ' D10, so Generated holds only flagged rows while Both mixes one with D1 and D12.
        Dim installed As String = CreateInstalled(name,
            "INSERT INTO Categories VALUES (1,'C-BOTH','Both','1'),(5,'C-EQ','Equal','1'),(6,'C-DOT','Dotted','1'),(7,'C-INST','InstalledOnly','1'),(8,'C-GEN','Generated','1')",
            "INSERT INTO Documents VALUES (1,1,'D1','4','Bolt M6',1,'/parts/bolts.par','/std/bolts.par',0),(12,1,'D12','2.0.1','Hash',1,'#','/std/hash.par',0)," &
            "(13,1,'D13','0','Gen',1,'/parts/gen.par','/std/gen.par',1),(6,5,'D6','3','Screw',1,'a','a',0),(7,6,'D7','1.2.3','Rivet',1,'a','a',0)," &
            "(8,7,'D8','1','Inst',1,'a','a',0),(9,8,'D9','1','G1',1,'a','a',1),(10,8,'D10','1','G2',1,'a','a',1)",
            "INSERT INTO lngDoc VALUES (1,1),(1,2),(12,1),(13,1),(6,1),(7,1),(8,1),(9,1),(10,1)")
        ' The main DDB comes first in the list, and any extra DDBs are appended after it.
        Dim ddbs As List(Of String) = Attach(ddb)
        ddbs.AddRange(Attach(more))
        Return New SmartInstallerDB(ddbs, Server, installed, "", "")
    End Function

    ''' <summary>
    ''' Categories is keyed by branch name and yields untyped values, hence the CType to Category.
    ''' </summary>
    Private Shared Function Cat(ByVal oDB As SmartInstallerDB, ByVal branch As String) As SmartInstallerDB.Category
        Return CType(oDB.Categories(branch), SmartInstallerDB.Category)
    End Function

    <Fact>
    Public Sub CategoriesCarryTheirStateFromBothSides()
        Dim oDB As SmartInstallerDB = MainDB("cats")
        Dim branches As New List(Of String)(oDB.Categories.Keys.Cast(Of String))
        branches.Sort()
        ' AllInvalid is absent although the DDB defines it, because its only document, D3, carries
        ' the invalid change.
        Assert.Equal({"Both", "DeliveredOnly", "Dotted", "Equal", "Generated", "InstalledOnly", "SomeInvalid"}, branches)
        Assert.True(Cat(oDB, "Both").Delivered And Cat(oDB, "Both").Installed)
        Assert.True(Cat(oDB, "DeliveredOnly").Delivered And Not Cat(oDB, "DeliveredOnly").Installed)
        Assert.True(Cat(oDB, "InstalledOnly").Installed And Not Cat(oDB, "InstalledOnly").Delivered)
        ' ForUpdate: delivered change 5 over installed 4, 10204 over "1.2.3"; not 3 against 3.
        Assert.True(Cat(oDB, "Both").ForUpdate)
        Assert.True(Cat(oDB, "Dotted").ForUpdate)
        Assert.False(Cat(oDB, "Equal").ForUpdate)
        ' DeliveredOnly is expected false even though D2 has a change, since none of its documents
        ' is installed.
        Assert.False(Cat(oDB, "DeliveredOnly").ForUpdate)
        Assert.True(Cat(oDB, "SomeInvalid").HasInvalidPart)
        ' Both has an invalid part through D11 alone.
        Assert.True(Cat(oDB, "Both").HasInvalidPart)
        Assert.False(Cat(oDB, "Equal").HasInvalidPart)
        ' Both installed documents of Generated, D9 and D10, carry the flag; Both is false because
        ' D1 and D12 do not.
        Assert.True(Cat(oDB, "Generated").HasAllPartsGenerated)
        Assert.False(Cat(oDB, "Both").HasAllPartsGenerated)
        ' 7 is the single DBconfig value in the DDB.
        Assert.Equal(7, oDB.DeliveredVersion.ToInteger)
        Assert.False(oDB.EmptyDBOrFreeContent)
        ' Five matches the eight DDB documents minus D3, D4 and D11, the three with change 100.
        Assert.Equal(5, oDB.AllDocsCount)
        Assert.Equal(1, oDB.NewDocsCount)
        oDB.Dispose()
    End Sub

    <Fact>
    Public Sub EmptyOrFreeContentInstalledDatabases()
        Dim ddb As List(Of String) = Attach(CreateDDB("free", "INSERT INTO Categories VALUES (1,'C-F','Free','888')", "INSERT INTO DBconfig VALUES (1)"))
        ' An installed database with no rows and one holding the same '888' category as the DDB
        ' are both expected to count as empty or free content, unlike MainDB's result.
        For Each installed As String In {CreateInstalled("free-empty"), CreateInstalled("free-888", "INSERT INTO Categories VALUES (1,'C-F','Free','888')")}
            Dim oDB As New SmartInstallerDB(ddb, Server, installed, "", "")
            Assert.True(oDB.EmptyDBOrFreeContent)
            oDB.Dispose()
        Next
    End Sub

    <Fact>
    Public Sub LoadDocsMergesDeliveredAndInstalledDocumentsByGUID()
        Dim oDB As SmartInstallerDB = MainDB("docs")
        ' Documents is only checked after LoadDocs; the True and False arguments are each
        ' exercised once in this test.
        Cat(oDB, "Both").LoadDocs(True)
        Dim docs As Hashtable = Cat(oDB, "Both").Documents
        Dim doc As Func(Of String, SmartInstallerDB.Document) = Function(guid) CType(docs(guid), SmartInstallerDB.Document)
        ' Four entries: D1 and D11 from the DDB, D12 and D13 from the installed side, merged on
        ' GUID so that D1 appears only once.
        Assert.Equal(4, docs.Count)

        Assert.True(doc("D1").Delivered And doc("D1").Installed)
        Assert.Equal("bolts.par", doc("D1").Multiparname)
        ' D1's installed row lists '/parts/bolts.par' then '/std/bolts.par', and the first is
        ' expected. D12 (first path '#') and D13 (generated) expect their second path instead.
        Assert.Equal("/parts/bolts.par", doc("D1").InstalledMultipar)
        Assert.Equal(4, doc("D1").VersionInstalled)
        Assert.False(doc("D1").Invalid Or doc("D1").Generated)

        ' D11 is flagged both Invalid and Remove although it is not installed, and its
        ' Multiparname is the empty string rather than Nothing.
        Assert.True(doc("D11").Invalid And doc("D11").Remove And Not doc("D11").Installed)
        Assert.Equal("", doc("D11").Multiparname)

        Assert.True(doc("D12").Installed And Not doc("D12").Delivered)
        Assert.Equal("/std/hash.par", doc("D12").InstalledMultipar)
        ' The dotted installed version '2.0.1' is expected as the integer 20001.
        Assert.Equal(20001, doc("D12").VersionInstalled)

        Assert.True(doc("D13").Generated)
        Assert.Equal("/std/gen.par", doc("D13").InstalledMultipar)
        Assert.Equal(0, doc("D13").VersionInstalled)

        Cat(oDB, "Dotted").LoadDocs(False)
        ' D7's installed '1.2.3' is expected as 10203, one below the delivered change 10204 that
        ' makes Dotted ForUpdate.
        Assert.Equal(10203, CType(Cat(oDB, "Dotted").Documents("D7"), SmartInstallerDB.Document).VersionInstalled)
        oDB.Dispose()
    End Sub

    <Fact>
    Public Sub QueryDocsAndCountsCoverEveryDDB()
        ' A second DDB with its own category Second, two documents whose part names also start
        ' with 'Bolt', DBconfig 3 and no Filenames rows.
        Dim second As String = CreateDDB("query-second",
            "INSERT INTO Categories VALUES (1,'C-SEC','Second','1')",
            "INSERT INTO Documents VALUES (1,1,'S1',0,1,1),(2,1,'S2',7,1,2)",
            "INSERT INTO PartNames VALUES (1,'Bolt M10'),(2,'Bolt M12')",
            "INSERT INTO Changes VALUES (1,1,1),(2,1,7)",
            "INSERT INTO ChangeList VALUES (1,'New',1)",
            "INSERT INTO DBconfig VALUES (3)")
        Dim oDB As SmartInstallerDB = MainDB("query", second)
        Assert.False(oDB.Categories.Contains("AllInvalid"))
        ' QueryDocs maps each matching document to its GUID. 'Bolt%' is a LIKE pattern that
        ' matches Bolt M6, Bolt M8, Bolt M10 and Bolt M12 across both DDBs.
        Dim found As Dictionary(Of SmartInstallerDB.Document, String) = oDB.QueryDocs("Bolt%", False, False)
        ' D11 is returned although it is invalid. The values are sorted here because the
        ' dictionary gives no order.
        Assert.Equal({"D1", "D11", "S1", "S2"}, found.Values.OrderBy(Function(g) g))
        Dim s2 As SmartInstallerDB.Document = found.Keys.Single(Function(d) d.GUID = "S2")
        Assert.Equal("C-SEC", s2.CategoryGUID)
        ' S2's 7 and S1's 0 match the fourth Documents column of their rows, and the category GUID
        ' comes from the second DDB's own Categories.
        Assert.Equal(7, s2.VersionInstalled)
        Assert.Equal(0, found.Keys.Single(Function(d) d.GUID = "S1").VersionInstalled)
        ' 3 is the second DDB's DBconfig value, not the main DDB's 7.
        Assert.Equal(3, oDB.DeliveredVersion.ToInteger)
        ' 7 is the main DDB's 5 plus S1 and S2, and NewDocsCount likewise rises from 1 to 2.
        Assert.Equal(7, oDB.AllDocsCount)
        Assert.Equal(2, oDB.NewDocsCount)
        oDB.Dispose()
    End Sub
End Class
