' Compares one or more delivery databases with the installed parts database and builds one record
' per category saying whether it is delivered, installed, due for update or invalid. A constructor
' sets the installed-database kind; NewInit then opens all connections, reads the delivered
' version, merges category and document rows into a keyed result table, and loads the shared
' file-name table. The resulting Category objects load their Document records on demand through
' LoadDocs, and each Document reads its own change history. The installed connection, the database
' kind and the FileNames and DocChanges tables are Shared fields, so every live instance uses
' whatever the most recent constructor or Dispose left in them.
Imports System.Data.OleDb
Imports CADTeam
Imports CADTeam.Common
Imports SE.CORE
Imports SMAP6.Base

Public Class SmartInstallerDB


    Public Enum DocToInstall
        Add
        Update
        Remove
        NoChange
    End Enum
    ''' <summary>
    ''' Category stores values of this kind in InstallationType and OldInstallationType.
    ''' </summary>
    Public Enum CatToInstal
        Update
        UpdateAdd
        Add
        Remove
        NoChange
        NoChangeForGenerated
        UpdateNew
    End Enum
    ''' <summary>
    ''' Kind of installed database. LocalDb is only the initial shared value, because both
    ''' constructors replace it with Access or SqlServer; the delivery databases are always reached
    ''' through SqlClient whatever this says.
    ''' </summary>
    Public Enum ActiveDB
        LocalDb
        SqlServer
        Access
    End Enum
    ''' <summary>
    ''' One category, stored in SmartInstallerDB.Categories under its branch. CreateCategories
    ''' copies its flags from the result table, and Documents stays Nothing until LoadDocs runs.
    ''' </summary>
    Public Class Category

        Private _Branch As String
        Private _GUID As String
        Private _ForUpdate As Boolean
        Private _HasInvalidPart As Boolean
        Private _HasAllPartsGenerated As Boolean
        Private _Installed As Boolean
        Private _Delivered As Boolean
        Private _Documents As Hashtable
        Private _InstallationType As CatToInstal
        Private _OldInstallationType As CatToInstal
        Private _SetByUser As Boolean = False
        Private _OldSetByUser As Boolean = False
        Private _CancelGenerated As Boolean = False
        ''' <summary>
        ''' One connection per delivery database path, in path order. FillDocs hands this same list
        ''' to every Document it creates, so those Documents can query only until Dispose closes the
        ''' list.
        ''' </summary>
        Private ddblocalconn As List(Of SQLClient.SQLConnection) = New List(Of SQLClient.SQLConnection)

        ''' <summary>
        ''' Each path is reduced to a database name by GetNormalizedNameFromPath and paired with the
        ''' LocalDb data source, the same recipe ConnectDB uses. The connections are created closed;
        ''' SqlDataAdapter.Fill opens a closed connection and closes it again afterwards.
        ''' </summary>
        Public Sub New(ddbname As List(Of String))
            For i As Integer = 0 To ddbname.Count - 1
                ddblocalconn.Add(New SQLClient.SQLConnection(String.Format("Data Source=" + SMAP6.Base.DB.Executive.Access.GetLocalDbConnVersion() + ";Initial Catalog={0};Integrated Security=True", Base.DB.Executive.LocalDbSupport.GetNormalizedNameFromPath(ddbname(i)))))

            Next
        End Sub
        ''' <summary>
        ''' Closes and disposes each connection in turn. An exception from one connection ends the
        ''' loop without being raised to the caller.
        ''' </summary>
        Public Sub Dispose()
            Try
                For i As Integer = 0 To ddblocalconn.Count - 1
                    ddblocalconn(i).Close()
                    ddblocalconn(i).Dispose()
                Next
            Catch exc As Exception
            End Try
        End Sub
        Public Property Branch() As String
            Get
                Return _Branch
            End Get
            Set(ByVal value As String)
                _Branch = value
            End Set
        End Property
        Public Property GUID() As String
            Get
                Return _GUID
            End Get
            Set(ByVal value As String)
                _GUID = value
            End Set
        End Property
        Public Property ForUpdate() As Boolean
            Get
                Return _ForUpdate
            End Get
            Set(ByVal value As Boolean)
                _ForUpdate = value
            End Set
        End Property
        Public Property HasInvalidPart() As Boolean
            Get
                Return _HasInvalidPart
            End Get
            Set(ByVal value As Boolean)
                _HasInvalidPart = value
            End Set
        End Property
        Public Property HasAllPartsGenerated() As Boolean
            Get
                Return _HasAllPartsGenerated
            End Get
            Set(ByVal value As Boolean)
                _HasAllPartsGenerated = value
            End Set
        End Property
        Public Property Installed() As Boolean
            Get
                Return _Installed
            End Get
            Set(ByVal value As Boolean)
                _Installed = value
            End Set
        End Property
        Public Property Delivered() As Boolean
            Get
                Return _Delivered
            End Get
            Set(ByVal value As Boolean)
                _Delivered = value
            End Set
        End Property
        ''' <summary>
        ''' Keyed by document GUID with Document values once LoadDocs has run.
        ''' </summary>
        Public Property Documents() As Hashtable
            Get
                Return _Documents
            End Get
            Set(ByVal value As Hashtable)
                _Documents = value
            End Set
        End Property
        Public Property InstallationType() As CatToInstal
            Get
                Return _InstallationType
            End Get
            Set(ByVal value As CatToInstal)
                _InstallationType = value
            End Set
        End Property
        Public Property OldInstallationType() As CatToInstal
            Get
                Return _OldInstallationType
            End Get
            Set(ByVal value As CatToInstal)
                _OldInstallationType = value
            End Set
        End Property
        Public Property SetByUser() As Boolean
            Get
                Return _SetByUser
            End Get
            Set(ByVal value As Boolean)
                _SetByUser = value
            End Set
        End Property
        Public Property OldSetByUser() As Boolean
            Get
                Return _OldSetByUser
            End Get
            Set(ByVal value As Boolean)
                _OldSetByUser = value
            End Set
        End Property
        Public Property CancelGenerated() As Boolean
            Get
                Return _CancelGenerated
            End Get
            Set(ByVal value As Boolean)
                _CancelGenerated = value
            End Set
        End Property
        ''' <summary>
        ''' Each call replaces Documents with a freshly built table. The forced collection runs
        ''' twice around WaitForPendingFinalizers, so objects freed by finalizers during the first
        ''' pass are reclaimed in the second.
        ''' </summary>
        Public Sub LoadDocs(Optional ByVal ShowProgress As Boolean = True)

            _Documents = Me.FillDocs(ShowProgress)
            GC.Collect(GC.MaxGeneration, GCCollectionMode.Forced)
            GC.WaitForPendingFinalizers()
            GC.Collect(GC.MaxGeneration, GCCollectionMode.Forced)

        End Sub
        ''' <summary>
        ''' Builds the document table in two passes. The first pass adds delivery rows from every
        ''' delivery database, marked Delivered and with their change history read. The second pass
        ''' adds installed rows from the installed database, and a GUID already present is merged
        ''' into the existing Document. A document in both databases therefore ends as one object
        ''' with both Delivered and Installed set. When no query yields a table, the result is an
        ''' empty Hashtable.
        ''' </summary>
        Private Function FillDocs(Optional ByVal ShowProgress As Boolean = True) As Hashtable
            Dim oCmd As IDbCommand
            Dim oAd As IDbDataAdapter
            Dim ht As New Hashtable
            Dim ds As New DataSet
            Dim ProgressTitle As String = Singleton(Of LRS).Instance("siDDBDocLoad", "#<siDDBDocLoad>")
            Dim ProgressTitle2 As String = Singleton(Of LRS).Instance("siInstalledDocLoad", "#<siInstalledDocLoad>")
            Dim frm As Utilities.frmProgress

            Dim oLocalAd As SQLClient.SQLDataAdapter
            Dim oLocalCmd As SQLClient.SQLCommand
            ' All delivery databases fill the same DataSet without a table name, so their rows
            ' collect in Tables(0). A database whose fill throws contributes nothing.
            For i As Integer = 0 To ddblocalconn.Count - 1
                oLocalCmd = New SQLClient.SQLCommand
                oLocalAd = New SQLClient.SQLDataAdapter
                oLocalCmd.Connection = ddblocalconn(i)
                ' The category GUID is placed straight into the WHERE clause, so GUID must be
                ' assigned before LoadDocs is called.
                oLocalCmd.CommandText = String.Format(SelectDocByCatGUIDddb, _GUID)
                oLocalAd.SelectCommand = oLocalCmd
                Try
                    oLocalAd.Fill(ds)
                Catch exc As Exception
                End Try
            Next
            ' Tables.Count stays 0 when no delivery fill succeeded, and then the whole delivery
            ' pass is skipped.
            If ds.Tables.Count > 0 Then

                If ShowProgress Then
                    frm = New Utilities.frmProgress(ProgressTitle, False, "")
                    frm.NumericProgress(ProgressTitle, ds.Tables(0).Rows.Count, False)
                    frm.TopMost = True
                    frm.Show()
                End If
                ' Lets the newly shown progress window paint before the row loop keeps the UI
                ' thread busy.
                Application.DoEvents()
                For i As Integer = 0 To ds.Tables(0).Rows.Count - 1
                    Dim dr As DataRow = ds.Tables(0).Rows(i)
                    ' Every Document gets the category's connection list, so its FillChanges
                    ' queries all delivery databases.
                    Dim Doc As New Document(ddblocalconn)
                    Dim IdFile As Integer = CInt(dr("id_file"))
                    Doc.Multiparname = ""
                    If ShowProgress Then frm.ShowProgress(CStr(dr("partname")), i + 1)

                    ' The multi-part name comes from the shared FileNames table loaded by
                    ' GetFilenames. An id_file of 0 or less, a FileNames set to Nothing by
                    ' Dispose, or no matching row all leave Multiparname as the empty string set
                    ' above.
                    If IdFile > 0 AndAlso FileNames IsNot Nothing Then
                        ' For IdFile 7 the filter reads id_file= '7'; the second column (index 1)
                        ' of the first matching row becomes the multi-part name.
                        Dim FileFilter As String = "id_file= '" & CStr(IdFile) & "'"
                        Dim FileRows As DataRow() = FileNames.Select(FileFilter)
                        If FileRows.Length > 0 Then

                            Dim FileRow As DataRow = FileRows(0)
                            Doc.Multiparname = CStr(FileRow(1))
                        End If

                    End If

                    Doc.Partname = CStr(dr("partname"))
                    Doc.GUID = CStr(dr("DocGuid"))

                    Doc.Delivered = True
                    Doc.Installed = False
                    ' FillChanges also replaces Doc.Changes. It returns True when the document has
                    ' a change with ID 100, and such a document is flagged for removal as well as
                    ' marked invalid.
                    Doc.Invalid = Doc.FillChanges()
                    If Doc.Invalid Then Doc.Remove = True
                    Try
                        ' A GUID that occurs in two delivery databases makes Add throw on the
                        ' second row, which is dropped, so the first delivery row wins.
                        ht.Add(Doc.GUID, Doc)
                    Catch ex As Exception

                    End Try

                Next

            End If


            ' A new DataSet is needed so the installed rows land alone in Tables(0) instead of
            ' after the delivery rows.
            ds = New DataSet

            ' In Access mode the installed database is reached through OleDb, otherwise through
            ' SqlClient. The IDb interfaces let the rest of the code treat both the same way.
            If Active_DB = ActiveDB.Access Then
                oCmd = New OleDbCommand
                oAd = New OleDbDataAdapter
            Else
                oCmd = New SQLClient.SQLCommand
                oAd = New SQLClient.SQLDataAdapter
            End If
            oCmd.Connection = _ConnInstalled
            ' The first installed query joins lngDoc. A document listed there more than once
            ' returns several rows with the same GUID, and the duplicates take the merge path
            ' below.
            oCmd.CommandText = String.Format(SelectDocByCatGUIDugs, _GUID)
            oAd.SelectCommand = oCmd
            Try
                oAd.Fill(ds)
            Catch exc As Exception

            End Try
            ' When the lngDoc query leaves no table, the query is retried without that join. Every
            ' column the loop reads, such as PartName, Status, DocVersion, SourceFilePath and
            ' FilePath, is returned by both queries.
            If ds.Tables.Count = 0 Then
                ds = New DataSet

                If Active_DB = ActiveDB.Access Then
                    oCmd = New OleDbCommand
                    oAd = New OleDbDataAdapter
                Else
                    oCmd = New SQLClient.SQLCommand
                    oAd = New SQLClient.SQLDataAdapter
                End If
                oCmd.Connection = _ConnInstalled
                oCmd.CommandText = String.Format(SelectDocByCatGUIDeds, _GUID)
                oAd.SelectCommand = oCmd
                Try
                    oAd.Fill(ds)
                Catch exc As Exception

                End Try

            End If

            If ds.Tables.Count > 0 Then
                If ShowProgress Then
                    ' frm is Nothing when no delivery query gave a table.
                    If frm IsNot Nothing Then frm.Dispose()
                    frm = New Utilities.frmProgress(ProgressTitle2, False, "")
                    frm.NumericProgress(ProgressTitle2, ds.Tables(0).Rows.Count, False)
                    frm.TopMost = True
                    frm.Show()
                End If
                Application.DoEvents()
                For i As Integer = 0 To ds.Tables(0).Rows.Count - 1
                    Dim dr As DataRow = ds.Tables(0).Rows(i)
                    Dim Doc As New Document(ddblocalconn)
                    Doc.Partname = CStr(dr("PartName"))
                    Doc.GUID = CStr(dr("DocGuid"))
                    Doc.Generated = False
                    Try
                        ' Status 1 marks a document as generated. A null or non-numeric Status
                        ' leaves Generated False.
                        If CInt(dr("Status")) = 1 Then Doc.Generated = True
                    Catch exc As Exception
                    End Try
                    If ShowProgress Then frm.ShowProgress(Doc.Partname, i + 1)
                    Dim DocVersion As Integer = 0
                    Try
                        ' A DocVersion that CInt cannot convert leaves 0 here, which triggers the
                        ' text fallback below.
                        DocVersion = CInt(dr("DocVersion"))
                    Catch exc As Exception
                    End Try
                    ' A zero or unreadable DocVersion falls back to the DocVersion text converted by
                    ' SmapVersion.ToInteger.
                    If DocVersion = 0 Then
                        Dim MyVersion As New SmapVersion(CStr(dr("DocVersion")))
                        DocVersion = MyVersion.ToInteger
                    End If
                    Doc.VersionInstalled = DocVersion
                    Doc.Delivered = False
                    Doc.Installed = True
                    Try
                        Dim File As String = CStr(dr("SourceFilePath"))
                        ' A SourceFilePath of "#", or any generated document, takes its installed
                        ' path from FilePath instead. A null SourceFilePath makes CStr throw,
                        ' leaving InstalledMultipar unset.
                        If File = "#" OrElse Doc.Generated Then
                            Doc.InstalledMultipar = CStr(dr("FilePath"))
                        Else
                            Doc.InstalledMultipar = File
                        End If
                    Catch exc As Exception

                    End Try

                    Try
                        ' The merge path repeats the version, path and status logic on the
                        ' Document already in the table. That object keeps its delivery-side
                        ' Multiparname, Changes and Delivered flag, and gains the installed
                        ' version, path and Installed flag; Generated can only become True there,
                        ' never reset.
                        ht.Add(Doc.GUID, Doc)
                    Catch ex As Exception
                        'already added from delivery database
                        Dim ExistentDoc As Document = ht.Item(Doc.GUID)
                        Dim DocVersion2 As Integer = 0
                        Try
                            DocVersion2 = CInt(dr("DocVersion"))
                        Catch exc As Exception
                        End Try
                        If DocVersion2 = 0 Then
                            Dim MyVersion As New SmapVersion(CStr(dr("DocVersion")))
                            DocVersion2 = MyVersion.ToInteger
                        End If
                        Try
                            Dim File As String = CStr(dr("SourceFilePath"))
                            If File = "#" OrElse Doc.Generated Then
                                ExistentDoc.InstalledMultipar = CStr(dr("FilePath"))
                            Else
                                ExistentDoc.InstalledMultipar = File
                            End If
                        Catch exc As Exception
                        End Try
                        Try
                            If CInt(dr("Status")) = 1 Then ExistentDoc.Generated = True
                        Catch exc As Exception
                        End Try

                        ExistentDoc.VersionInstalled = DocVersion2
                        ExistentDoc.Installed = True
                    End Try

                Next

            End If
            ' Closes whichever window the last pass showed.
            If ShowProgress AndAlso frm IsNot Nothing Then
                frm.Dispose()
            End If

            Return ht
        End Function


    End Class
    ''' <summary>
    ''' One part document. FillDocs and QueryDocs fill it from database rows, and it keeps a
    ''' reference to its creator's connection list rather than a copy.
    ''' </summary>
    Public Class Document


        Private _Partname As String
        Private _Multiparname As String
        Private _InstalledMultipar As String
        Private _GUID As String
        Private _CategoryGUID As String
        Private _Installed As Boolean
        Private _Generated As Boolean = False
        Private _Delivered As Boolean
        Private _Add As Boolean = False
        Private _Remove As Boolean = False
        Private _VersionInstalled As Integer = 0
        Private _Changes As Collection
        Private _Invalid As Boolean = False
        Private _ConnDeliveryDoc As List(Of SQLClient.SQLConnection)

        Public Sub New(ConnDelivery As List(Of SQLClient.SQLConnection))

            _ConnDeliveryDoc = ConnDelivery
        End Sub
        Public Property Partname() As String
            Get
                Return _Partname
            End Get
            Set(ByVal value As String)
                _Partname = value
            End Set
        End Property
        Public Property Multiparname() As String
            Get
                Return _Multiparname
            End Get
            Set(ByVal value As String)
                _Multiparname = value
            End Set
        End Property
        Public Property InstalledMultipar() As String
            Get
                Return _InstalledMultipar
            End Get
            Set(ByVal value As String)
                _InstalledMultipar = value
            End Set
        End Property
        Public Property GUID() As String
            Get
                Return _GUID
            End Get
            Set(ByVal value As String)
                _GUID = value
            End Set
        End Property
        Public Property CategoryGUID() As String
            Get
                Return _CategoryGUID
            End Get
            Set(ByVal value As String)
                _CategoryGUID = value
            End Set
        End Property
        Public Property Installed() As Boolean
            Get
                Return _Installed
            End Get
            Set(ByVal value As Boolean)
                _Installed = value
            End Set
        End Property
        Public Property Generated() As Boolean
            Get
                Return _Generated
            End Get
            Set(ByVal value As Boolean)
                _Generated = value
            End Set
        End Property
        Public Property Delivered() As Boolean
            Get
                Return _Delivered
            End Get
            Set(ByVal value As Boolean)
                _Delivered = value
            End Set
        End Property
        Public Property Add() As Boolean
            Get
                Return _Add
            End Get
            Set(ByVal value As Boolean)
                _Add = value
            End Set
        End Property
        Public Property Remove() As Boolean
            Get
                Return _Remove
            End Get
            Set(ByVal value As Boolean)
                _Remove = value
            End Set
        End Property
        ''' <summary>
        ''' FillDocs stores the installed version here, but QueryDocs stores the delivery version,
        ''' so the meaning depends on which method built the object.
        ''' </summary>
        Public Property VersionInstalled() As Integer
            Get
                Return _VersionInstalled
            End Get
            Set(ByVal value As Integer)
                _VersionInstalled = value
            End Set
        End Property
        Public Property Changes() As Collection
            Get
                Return _Changes
            End Get
            Set(ByVal value As Collection)
                _Changes = value
            End Set
        End Property
        Public Property Invalid() As Boolean
            Get
                Return _Invalid
            End Get
            Set(ByVal value As Boolean)
                _Invalid = value
            End Set
        End Property
        ''' <summary>
        ''' Runs the same change query against every delivery database, reusing one command and
        ''' adapter and changing only the connection, so rows from all databases collect in
        ''' Tables(0). It converts the rows into Change objects, replaces Changes with the new
        ''' collection even when it is empty, and returns True if any row has IdChange 100.
        ''' </summary>
        Public Function FillChanges() As Boolean
            Dim HasInvalid As Boolean = False
            Dim col As New Collection
            Dim ds As New DataSet
            Dim cmd As New SQLClient.SQLCommand
            Dim da As New SQLClient.SQLDataAdapter
            For i As Integer = 0 To _ConnDeliveryDoc.Count - 1
                cmd.Connection = _ConnDeliveryDoc(i)
                cmd.CommandText = String.Format(SelectChanges, _GUID)
                da.SelectCommand = cmd
                Try
                    da.Fill(ds)
                Catch exc As Exception
                End Try
            Next

            If ds.Tables.Count > 0 Then
                For i As Integer = 0 To ds.Tables(0).Rows.Count - 1
                    Dim dr As DataRow = ds.Tables(0).Rows(i)
                    Dim Chg As New Change
                    ' Description, Priority and Version are converted outside any Try, so a null
                    ' or out-of-range value here ends FillChanges with an exception.
                    Chg.Description = CStr(dr("Description"))
                    Chg.Priority = CByte(dr("Priority"))
                    ' The version arrives as an integer and is wrapped through the integer
                    ' constructor of SmapVersion.
                    Chg.Version = New CADTeam.Common.SmapVersion(CInt(dr("Version")))
                    Try
                        ' CByte throws on null or on values above 255, and the Try then treats
                        ' that row as not invalid.
                        If CByte(dr("IdChange")) = 100 Then
                            HasInvalid = True

                        End If
                    Catch exc As Exception

                    End Try
                    Try
                        col.Add(Chg)
                    Catch exc As Exception

                    End Try

                Next
            End If
            _Changes = col
            Return HasInvalid

        End Function
    End Class
    ''' <summary>
    ''' Holder for one change-list entry, filled by Document.FillChanges.
    ''' </summary>
    Public Class Change

        Private _Priority As Byte
        Private _Description As String
        Private _Version As SmapVersion

        Public Property Priority() As Byte
            Get
                Return _Priority
            End Get
            Set(ByVal value As Byte)
                _Priority = value
            End Set
        End Property
        Public Property Description() As String
            Get
                Return _Description
            End Get
            Set(ByVal value As String)
                _Description = value
            End Set
        End Property
        Public Property Version() As SmapVersion
            Get
                Return _Version
            End Get
            Set(ByVal value As SmapVersion)
                _Version = value
            End Set
        End Property
    End Class

    Private Const SelectCat As String = "SELECT * FROM Categories"
    ''' <summary>
    ''' {0} is replaced by the category GUID through String.Format. This delivery query adds the
    ''' part name from PartNames and the id_file used for the FileNames lookup.
    ''' </summary>
    Private Const SelectDocByCatGUIDddb As String = "SELECT id_file, Partname, Documents.aguid as DocGuid, Documents.version as DocVersion" & _
                                                    "  FROM Documents, Categories, PartNames " & _
        "WHERE Documents.id_cat = Categories.id_cat AND  Documents.id_part = PartNames.id_part and Categories.aGUID='{0}'"


    Private Const SelectDocByCatGUIDeds As String = "SELECT id_file, Partname, Documents.aguid as DocGuid, Documents.version as DocVersion, SourceFilePath, FilePath, Status" & _
                                                   " FROM Documents, Categories " & _
        "WHERE Documents.id_cat = Categories.id_cat AND Categories.aGUID='{0}'"


    ''' <summary>
    ''' Installed-side query; the lngDoc join can return one row per id_lang for the same document.
    ''' </summary>
    Private Const SelectDocByCatGUIDugs As String = "SELECT Partname, Documents.aGUID as DocGuid, Documents.version as DocVersion, SourceFilePath, FilePath, Status, id_lang" & _
                                                   " FROM Documents, Categories, lngDoc " & _
                                                   "WHERE Documents.id_cat = Categories.id_cat AND lngDoc.id_doc = Documents.id_doc AND Categories.aGUID='{0}'"


    Private Const SelectDeliveredVersion As String = "SELECT Version FROM DBconfig"
    Private Const SelectChanges As String = "SELECT ChangeList.Description as Description, ChangeList.Priority as Priority, " & _
    "Changes.Version as Version, ChangeList.ID_change as IdChange" & _
    " FROM Documents, Changes, ChangeList" & _
    " WHERE Changes.id_doc = Documents.id_doc" & _
    " AND Changes.id_change = ChangeList.ID_change" & _
    " AND Documents.aGUID='{0}'"
    ''' <summary>
    ''' Same as SelectChanges but across all documents, with the document GUID added so rows can be
    ''' grouped afterwards; GetChanges uses it.
    ''' </summary>
    Private Const SelectChangesNew As String = "SELECT ChangeList.Description as Description, ChangeList.Priority as Priority, " & _
    "Changes.Version as Version, ChangeList.ID_change as IdChange, Documents.aGUID as aGUID " & _
    "FROM Documents, Changes, ChangeList" & _
    " WHERE Changes.id_doc = Documents.id_doc" & _
    " AND Changes.id_change = ChangeList.ID_change"

    Private Const SelectAllDocs As String = "SELECT * FROM Documents"

    ''' <summary>
    ''' Counts the documents whose version equals the highest version found in Documents of that
    ''' database.
    ''' </summary>
    Private Const SelectChangedDocs As String = "SELECT count(d.id_doc) cnt " &
                                                "FROM Documents d " &
                                                "where d.version = (Select max(d1.version) from Documents d1)"

    Private Const SelectDocByPartName As String = "SELECT id_file, Partname, Documents.aguid as DocGuid, Documents.version as DocVersion, Documents.id_cat, Categories.aguid as CatGuid " & _
                                                   "FROM Documents, Categories, PartNames " & _
                                                   "WHERE Documents.id_cat = Categories.id_cat AND Documents.id_part = PartNames.id_part and PartNames.partname LIKE @partQuery ORDER BY id_cat, id_file"
    Private Const UGSDB As String = "StandardParts.mdb"

    ''' <summary>
    ''' Keyed by branch, not by GUID. CreateCategories keeps only the first category it meets for
    ''' each branch.
    ''' </summary>
    Private _Categories As New Hashtable
    Private _DeliveryDBPath As List(Of String)
    Private _OldDBPath As String
    Private _ConnDelivery As List(Of SQLClient.SQLConnection)
    ''' <summary>
    ''' Shared by all instances. ConnectDB replaces it, and Category.FillDocs reads it through this
    ''' shared field.
    ''' </summary>
    Private Shared _ConnInstalled As IDbConnection
    Private _Add As Collection = New Collection
    Private _Remove As Collection = New Collection
    Private _Update As Collection = New Collection
    Private _DBServer As String
    Private _DBName As String
    Private _DBUser As String
    Private _DBPwd As String
    Private _EmptyDBOrFreeContent As Boolean = False

    ''' <summary>
    ''' -1 means not counted yet. AllDocsCount fills it on first read and then returns the cached
    ''' value.
    ''' </summary>
    Private _AllDocsCount As Integer = -1
    Private _DeliveredVersion As CADTeam.Common.SmapVersion

    ''' <summary>
    ''' Shared, so constructing a second SmartInstallerDB changes the database kind used by the
    ''' first one too.
    ''' </summary>
    Private Shared Active_DB As SmartInstallerDB.ActiveDB = ActiveDB.LocalDb
    ''' <summary>
    ''' Filled by GetFilenames and read by every Category.FillDocs. Dispose sets it to Nothing,
    ''' after which FillDocs skips the multi-part lookup.
    ''' </summary>
    Private Shared FileNames As DataTable
    Private Shared DocChanges As DataTable
    ''' <summary>
    ''' OldDB is the path of the installed Access file, opened in ConnectDB with the Jet OLE DB
    ''' provider.
    ''' </summary>
    Public Sub New(ByVal DeliveryDB As List(Of String), ByVal OldDB As String)
        _DeliveryDBPath = DeliveryDB
        _OldDBPath = OldDB
        Active_DB = ActiveDB.Access
        Me.NewInit()
    End Sub

    ''' <summary>
    ''' The installed database is on SQL Server. Server, name, user and password are kept for
    ''' ConnectDB to build the connection string.
    ''' </summary>
    Public Sub New(ByVal DeliveryDB As List(Of String), DBServer As String, DBName As String, DBUser As String, DBPwd As String)
        _DeliveryDBPath = DeliveryDB
        _DBServer = DBServer
        _DBName = DBName
        _DBUser = DBUser
        _DBPwd = DBPwd
        Active_DB = ActiveDB.SqlServer
        Me.NewInit()
    End Sub
    ''' <summary>
    ''' ConnectDB must run first, because every later step queries _ConnDelivery or _ConnInstalled.
    ''' GetFilenames runs during construction, so FileNames is ready before any caller triggers
    ''' Category.LoadDocs.
    ''' </summary>
    Private Sub NewInit()

        ConnectDB()
        FillDeliveredVersion()
        FillCategories()
        GetFilenames()
    End Sub
    ''' <summary>
    ''' Clears the shared tables, disposes each category's own connections, then the delivery
    ''' connections and the installed connection. FileNames and _ConnInstalled are shared, so this
    ''' also affects any other live instance.
    ''' </summary>
    Public Sub Dispose()
        DocChanges = Nothing
        FileNames = Nothing
        For Each cat As Category In _Categories.Values
            cat.Dispose()
        Next
        Try
            For i As Integer = 0 To _ConnDelivery.Count - 1
                _ConnDelivery(i).Close()
                _ConnDelivery(i).Dispose()
            Next
        Catch ex As Exception
        End Try

        Try
            _ConnInstalled.Close()
            _ConnInstalled.Dispose()
        Catch exc As Exception

        End Try

    End Sub

    Public ReadOnly Property Categories() As Hashtable
        Get
            Return _Categories
        End Get
    End Property
    Public Property DBPath() As List(Of String)
        Get
            Return _DeliveryDBPath
        End Get
        Set(ByVal value As List(Of String))
            _DeliveryDBPath = value
        End Set
    End Property
    Public ReadOnly Property DeliveredVersion() As CADTeam.Common.SmapVersion
        Get
            Return _DeliveredVersion
        End Get
    End Property
    Public ReadOnly Property EmptyDBOrFreeContent() As Boolean
        Get
            Return _EmptyDBOrFreeContent
        End Get
    End Property
    Public Property AddDocuments() As Collection
        Get
            Return _Add
        End Get
        Set(ByVal value As Collection)
            _Add = value
        End Set
    End Property
    Public Property RemoveDocuments() As Collection
        Get
            Return _Remove
        End Get
        Set(ByVal value As Collection)
            _Remove = value
        End Set
    End Property
    Public Property UpdateDocuments() As Collection
        Get
            Return _Update
        End Get
        Set(ByVal value As Collection)
            _Update = value
        End Set
    End Property
    ''' <summary>
    ''' Counts, in each delivery database, the documents that have no change with ID 100, and adds
    ''' the counts together. For example, databases with 40 and 25 such documents give 65. The total
    ''' is computed once, so later database changes are not seen.
    ''' </summary>
    Public ReadOnly Property AllDocsCount() As Integer
        Get
            If _AllDocsCount = -1 Then
                _AllDocsCount = 0
                For i As Integer = 0 To _ConnDelivery.Count - 1


                    Using cmd As New SQLClient.SQLCommand
                        cmd.Connection = _ConnDelivery(i)
                        cmd.CommandText = "SELECT Count(d.id_doc) AS Suma FROM Documents d where d.id_doc not in(select distinct(id_doc) from Changes where id_change = 100)"

                        Try
                            _AllDocsCount += CInt(cmd.ExecuteScalar)
                        Catch ex As Exception
                            ' A database whose count fails adds nothing; the others' counts stay.
                        End Try
                    End Using
                Next
            End If
            Return _AllDocsCount
        End Get
    End Property
    ''' <summary>
    ''' Recomputed on every read, with no caching. A failure in any one database makes the whole
    ''' result 0 instead of a partial sum.
    ''' </summary>
    Public ReadOnly Property NewDocsCount() As Integer
        Get
            Dim Result As Integer = 0
            For i As Integer = 0 To _ConnDelivery.Count - 1


                Using cmd As New SQLClient.SQLCommand
                    cmd.Connection = _ConnDelivery(i)
                    cmd.CommandText = SelectChangedDocs

                    Try
                        Result += CInt(cmd.ExecuteScalar)
                    Catch ex As Exception
                        Return 0
                    End Try
                End Using
            Next
            Return Result
        End Get
    End Property

    ''' <summary>
    ''' Opens one connection per delivery path and leaves them open for the instance's lifetime. It
    ''' then creates four indexes if they are missing; they cover the joins used here on
    ''' Changes.id_doc, Documents.id_cat, Documents.aGUID and PartNames.id_part. Nothing here is
    ''' caught, so a missing database, missing rights to create an index, or a bad installed
    ''' connection aborts construction.
    ''' </summary>
    Private Function ConnectDB() As Boolean
        If _ConnDelivery Is Nothing Then _ConnDelivery = New List(Of SQLClient.SQLConnection)

        For i As Integer = 0 To DBPath.Count - 1

            ' Same connection-string recipe as the Category constructor, so both reach the same
            ' database for a given path.
            Dim ConString As String = String.Format("Data Source=" + SMAP6.Base.DB.Executive.Access.GetLocalDbConnVersion() + ";Initial Catalog={0};Integrated Security=True", SMAP6.Base.DB.Executive.LocalDbSupport.GetNormalizedNameFromPath(DBPath(i)))
            _ConnDelivery.Add(New SQLClient.SQLConnection(ConString))
            ' j indexes the connection just added; it differs from i only when the list already
            ' held connections.
            Dim j As Integer = _ConnDelivery.Count - 1
            _ConnDelivery(j).Open()

            Using oCmd As New SQLClient.SQLCommand
                With oCmd

                    .Connection = _ConnDelivery(j)
                    .CommandText = "IF NOT EXISTS(SELECT * FROM sys.indexes WHERE object_id = object_id('dbo.Changes') AND NAME ='Changes_IX1') CREATE NONCLUSTERED INDEX [Changes_IX1] ON [dbo].[Changes] ([id_doc] ASC ) INCLUDE ([Version],[id_change]) WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, SORT_IN_TEMPDB = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY];"
                    .ExecuteNonQuery()

                    .CommandText = "IF NOT EXISTS(SELECT * FROM sys.indexes WHERE object_id = object_id('dbo.Documents') AND NAME ='Documents_IX1') CREATE NONCLUSTERED INDEX [Documents_IX1] ON [dbo].[Documents] ([id_cat] Asc ) INCLUDE ( " & vbTab & "[aGUID],[version], [id_file],[id_part]) WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, SORT_IN_TEMPDB = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY];"
                    .ExecuteNonQuery()

                    .CommandText = "IF NOT EXISTS(SELECT * FROM sys.indexes WHERE object_id = object_id('dbo.Documents') AND NAME ='Documents_IX2') CREATE NONCLUSTERED INDEX [Documents_IX2] ON [dbo].[Documents] ([aGUID] Asc)WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, SORT_IN_TEMPDB = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY];"
                    .ExecuteNonQuery()

                    .CommandText = "IF NOT EXISTS(SELECT * FROM sys.indexes WHERE object_id = object_id('dbo.PartNames') AND NAME ='PartNames_IX1') CREATE NONCLUSTERED INDEX [PartNames_IX1] ON [dbo].[PartNames] ([id_part] Asc ) INCLUDE ( " & vbTab & "[partname]) WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, SORT_IN_TEMPDB = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY];"
                    .ExecuteNonQuery()

                End With
            End Using

        Next

        Dim strConn As String = ""
        If Active_DB = ActiveDB.SqlServer Then
            ' When IsLocalServer returns True the connection uses Windows integrated security and
            ' ignores the user and password. Otherwise a SQL login with the stored user and
            ' password is used. Pooling is off in both cases.
            If SMAP6.Base.DB.Administrative.IsLocalServer(_DBServer, _DBUser, _DBPwd) Then

                strConn = "Data Source=" & SMAP6.Base.DB.Administrative.GetNormalizedLocalInstanceString(_DBServer) & ";Initial Catalog=" & _DBName & ";Packet Size=4096;Pooling=false;Trusted_Connection=True;Connection Timeout=60"
            Else
                strConn = "Persist Security Info=False;User ID=" & _DBUser & ";Password=" & _DBPwd & ";Initial Catalog=" & _DBName & ";Data Source=" & SMAP6.Base.DB.Administrative.GetNormalizedLocalInstanceString(_DBServer) & ";Packet Size=4096;Pooling=false;"
            End If
            _ConnInstalled = New SQLClient.SQLConnection(strConn)
        Else
            ' In Access mode the installed connection is made from the Access file _OldDBPath.
            _ConnInstalled = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & _OldDBPath)
        End If

        ' Opening here makes a bad installed path or server fail during construction rather than
        ' at the first query.
        _ConnInstalled.Open()
        Return True
    End Function
    ''' <summary>
    ''' Loads five tables into one DataSet: delivered categories, categories containing invalid
    ''' documents, installed categories, delivered documents with their latest versions, and
    ''' installed documents. It merges the categories into the keyed Result table, then sets the
    ''' invalid, all-generated and for-update information. Finally it turns the rows into Category
    ''' objects.
    ''' </summary>
    Private Sub FillCategories()

        Dim ds As New DataSet
        Dim ResultTbl As DataTable
        Dim FremiumContent As Boolean
        FillDelivery(ds)
        FillInvalid(ds)
        FillOldDB(ds)
        FillDeliveryDocs(ds)
        FillOldDBDocs(ds)
        ResultTbl = CreateResultTable(ds)
        InsertDelivery2Result(ResultTbl, ds)
        InsertOldDB2Result(ResultTbl, ds, FremiumContent)

        Dim InvalidCats As New Hashtable
        FindInvalids(ResultTbl, ds, InvalidCats)
        Dim CatsWithAllPartsGenerated As New Hashtable
        FindCategoriesWithAllPartsGenerated(ResultTbl, CatsWithAllPartsGenerated)
        ForUpdateParts(ResultTbl, ds)
        CreateCategories(ResultTbl, InvalidCats, CatsWithAllPartsGenerated)
        ' With no installed categories InsertOldDB2Result leaves FremiumContent True anyway. The
        ' flag also becomes True when every installed category has scatalog "888".
        If ds.Tables("OldDB").Rows.Count = 0 Or FremiumContent Then
            _EmptyDBOrFreeContent = True
        End If
    End Sub
    ''' <summary>
    ''' FileNames is created only when Nothing, so a second instance built before Dispose appends
    ''' its rows to the table already loaded.
    ''' </summary>
    Private Sub GetFilenames()

        Dim cmd As SQLClient.SQLCommand
        Dim da As SQLClient.SQLDataAdapter
        For i As Integer = 0 To _ConnDelivery.Count - 1
            cmd = New SQLClient.SQLCommand
            da = New SQLClient.SQLDataAdapter
            cmd.Connection = _ConnDelivery(i)
            cmd.CommandText = "SELECT * FROM Filenames"
            da.SelectCommand = cmd
            Try
                If FileNames Is Nothing Then FileNames = New DataTable
                da.Fill(FileNames)
            Catch exc As Exception

            End Try

        Next i
    End Sub

    ''' <summary>
    ''' Loads every change row, with its document GUID, from all delivery databases into the shared
    ''' DocChanges table, appending when the table already exists.
    ''' </summary>
    Private Sub GetChanges()

        Dim cmd As SQLClient.SQLCommand
        Dim da As SQLClient.SQLDataAdapter
        For i As Integer = 0 To _ConnDelivery.Count - 1
            cmd = New SQLClient.SQLCommand
            da = New SQLClient.SQLDataAdapter
            cmd.Connection = _ConnDelivery(i)
            cmd.CommandText = SelectChangesNew
            da.SelectCommand = cmd
            Try
                If DocChanges Is Nothing Then DocChanges = New DataTable
                da.Fill(DocChanges)
            Catch exc As Exception

            End Try

        Next i
    End Sub

    ''' <summary>
    ''' Filling into the named table "Delivery" appends rows across databases. DISTINCT removes
    ''' duplicates within a single database only.
    ''' </summary>
    Private Sub FillDelivery(ByVal ds As DataSet)
        Dim cmd As SQLClient.SQLCommand
        Dim da As SQLClient.SQLDataAdapter

        Dim Sel As String
        For i As Integer = 0 To _ConnDelivery.Count - 1
            cmd = New SQLClient.SQLCommand
            da = New SQLClient.SQLDataAdapter
            Sel = "SELECT DISTINCT Categories.aGUID as CatGuid, Categories.branch as CatBranch "
            Sel &= "FROM Categories "
            cmd.Connection = _ConnDelivery(i)
            cmd.CommandText = Sel
            da.SelectCommand = cmd
            Try
                da.Fill(ds, "Delivery")
            Catch ex As Exception

            End Try
        Next
    End Sub
    ''' <summary>
    ''' Lists the categories that contain at least one document with a change of ID 100.
    ''' </summary>
    Private Sub FillInvalid(ByVal ds As DataSet)
        Dim Sel As String
        Dim cmd As SQLClient.SQLCommand
        Dim da As SQLClient.SQLDataAdapter

        For i As Integer = 0 To _ConnDelivery.Count - 1
            cmd = New SQLClient.SQLCommand
            da = New SQLClient.SQLDataAdapter
            Sel = "SELECT DISTINCT Categories.aGUID "
            Sel &= "FROM Categories, Documents, Changes "
            Sel &= "WHERE Changes.id_change = 100 AND Categories.id_cat = Documents.id_cat AND Documents.id_doc = Changes.id_doc "
            cmd.Connection = _ConnDelivery(i)
            cmd.CommandText = Sel
            da.SelectCommand = cmd
            Try
                da.Fill(ds, "Invalid")
            Catch ex As Exception

            End Try
        Next
    End Sub
    ''' <summary>
    ''' IDbDataAdapter.Fill takes only a DataSet, so the rows go into a default-named table that is
    ''' then renamed. The rename has to happen before FillOldDBDocs, or its rows would join the same
    ''' default table.
    ''' </summary>
    Private Sub FillOldDB(ByVal ds As DataSet)
        Dim Sel As String = ""
        Dim cmd As IDbCommand
        Dim da As IDbDataAdapter


        If Active_DB = ActiveDB.Access Then
            cmd = New OleDbCommand
            da = New OleDbDataAdapter
        Else
            cmd = New SQLClient.SQLCommand
            da = New SQLClient.SQLDataAdapter
        End If
        Sel = "SELECT Categories.aGUID as CatGuid, Categories.branch as CatBranch, Categories.scatalog as scatalog "
        Sel &= "FROM Categories "
        cmd.Connection = _ConnInstalled
        cmd.CommandText = Sel
        da.SelectCommand = cmd
        Try
            da.Fill(ds)
            ds.Tables(ds.Tables.Count - 1).TableName = "OldDB"
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' A document's delivered version is its highest Changes.Version. Because the join is inner, a
    ''' document with no Changes rows is not listed.
    ''' </summary>
    Private Sub FillDeliveryDocs(ByVal ds As DataSet)
        Dim Sel As String
        Dim cmd As SQLClient.SQLCommand
        Dim da As SQLClient.SQLDataAdapter
        For i As Integer = 0 To _ConnDelivery.Count - 1
            cmd = New SQLClient.SQLCommand
            da = New SQLClient.SQLDataAdapter
            Sel = "SELECT DISTINCT Categories.aGUID AS CatGuid, Documents.aGUID AS DocGuid, Max(Changes.Version) AS DocVersion "
            Sel &= "FROM Categories, Documents, Changes "
            Sel &= "WHERE Categories.id_cat = Documents.id_cat And Documents.id_doc = Changes.id_doc "
            Sel &= "GROUP BY Categories.aGUID, Documents.aGUID "
            cmd.Connection = _ConnDelivery(i)
            cmd.CommandText = Sel
            da.SelectCommand = cmd
            Try
                da.Fill(ds, "DeliveryDocs")

            Catch ex As Exception
            End Try

        Next
    End Sub
    ''' <summary>
    ''' Installed versions come from Documents.version and may be dotted text; ForUpdateParts
    ''' handles both forms.
    ''' </summary>
    Private Sub FillOldDBDocs(ByVal ds As DataSet)
        Dim Sel As String = ""
        Dim cmd As IDbCommand
        Dim da As IDbDataAdapter
        If Active_DB = ActiveDB.Access Then
            cmd = New OleDbCommand
            da = New OleDbDataAdapter
        Else
            cmd = New SQLClient.SQLCommand
            da = New SQLClient.SQLDataAdapter
        End If
        Sel = "SELECT Categories.aGUID as CatGuid, Documents.aGUID as DocGuid, Documents.version as DocVersion "
        Sel &= "FROM Categories, Documents "
        Sel &= "WHERE Categories.id_cat = Documents.id_cat"
        cmd.Connection = _ConnInstalled
        cmd.CommandText = Sel
        da.SelectCommand = cmd
        Try
            da.Fill(ds)
            ds.Tables(ds.Tables.Count - 1).TableName = "OldDBDocs"
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The primary key on aGuid lets Rows.Contains and Rows.Find look up categories. Adding a
    ''' second row with the same GUID throws a ConstraintException.
    ''' </summary>
    Private Function CreateResultTable(ByVal ds As DataSet) As DataTable
        Dim tbl As New DataTable("Result")
        Dim pk As DataColumn()

        tbl.Columns.Add("aGuid", Type.GetType("System.String"))
        tbl.Columns.Add("Branch", Type.GetType("System.String"))
        tbl.Columns.Add("Delivered", Type.GetType("System.Boolean"))
        tbl.Columns.Add("Installed", Type.GetType("System.Boolean"))
        tbl.Columns.Add("ForUpdate", Type.GetType("System.Boolean"))
        tbl.Columns.Add("HasInvalidPart", Type.GetType("System.Boolean"))
        ReDim pk(0)
        pk(0) = tbl.Columns("aGuid")
        tbl.PrimaryKey = pk
        ds.Tables.Add(tbl)
        Return tbl
    End Function
    ''' <summary>
    ''' Delivered categories are added first, with every other flag False; InsertOldDB2Result later
    ''' sets Installed on these rows.
    ''' </summary>
    Private Sub InsertDelivery2Result(ByVal tblResult As DataTable, ByVal ds As DataSet)
        For Each row As DataRow In ds.Tables("Delivery").Rows
            Dim ResultRow As DataRow
            ResultRow = tblResult.NewRow
            ResultRow("aGuid") = row("CatGuid")
            ResultRow("Branch") = row("CatBranch")
            ResultRow("Installed") = False
            ResultRow("ForUpdate") = False
            ResultRow("HasInvalidPart") = False
            ResultRow("Delivered") = True
            tblResult.Rows.Add(ResultRow)
        Next
    End Sub
    ''' <summary>
    ''' For example, a category present on both sides keeps its delivery row and gets Installed
    ''' True, while an installed-only category gets a new row with Delivered False. bIsFreeContent
    ''' starts True and stays True only if no installed category has an scatalog other than "888",
    ''' or if there are none at all.
    ''' </summary>
    Private Sub InsertOldDB2Result(ByVal tblResult As DataTable, ByVal ds As DataSet, ByRef bIsFreeContent As Boolean)
        bIsFreeContent = True
        For Each row As DataRow In ds.Tables("OldDB").Rows
            Dim campo As String
            campo = CType(row("scatalog"), String)
            If campo <> "888" Then bIsFreeContent = False
            If Not tblResult.Rows.Contains(row("CatGuid")) Then
                Dim ResultRow As DataRow
                ResultRow = tblResult.NewRow
                ResultRow("aGuid") = row("CatGuid")
                ResultRow("Branch") = row("CatBranch")
                ResultRow("Delivered") = False
                ResultRow("ForUpdate") = False
                ResultRow("HasInvalidPart") = False
                ResultRow("Installed") = True
                tblResult.Rows.Add(ResultRow)
            Else
                Dim ResultRow As DataRow
                ResultRow = tblResult.Rows.Find(row("CatGuid"))
                ResultRow("Installed") = True
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sets HasInvalidPart on every Result row listed in Invalid. A category that is delivered but
    ''' not installed is also added to InvalidCats when, in a delivery database, all of its
    ''' documents carry change 100; CreateCategories then leaves it out. For example, 3 documents
    ''' with 3 invalid excludes the category, while 3 documents with 2 invalid keeps it with
    ''' HasInvalidPart set.
    ''' </summary>
    Private Sub FindInvalids(ByVal tblResult As DataTable, ByVal ds As DataSet, ByRef InvalidCats As Hashtable)
        Dim bIsInstalled As Boolean
        Dim bIsDelivered As Boolean
        Dim strCategory As String

        ' Without an Invalid table the caller's InvalidCats is returned as passed in.
        If ds.Tables.Contains("Invalid") = False Then Return
        Dim cmd As SQLClient.SQLCommand
        Dim da As SQLClient.SQLDataAdapter
        Dim Sel As String

        InvalidCats = New Hashtable
        For j As Integer = 0 To _ConnDelivery.Count - 1
            cmd = New SQLClient.SQLCommand
            da = New SQLClient.SQLDataAdapter


            'Set invalid flag
            For Each row As DataRow In ds.Tables("Invalid").Rows

                strCategory = row(0)
                Dim ResultRow As DataRow
                ResultRow = tblResult.Rows.Find(strCategory)
                bIsDelivered = ResultRow("Delivered")
                bIsInstalled = ResultRow("Installed")
                ResultRow("HasInvalidPart") = True

                If bIsInstalled = False And bIsDelivered = True Then 'Not install, just check if all documents are invalid, then add to collection
                    ' The starting values -1 and -2 differ, so if either count query fails the two
                    ' counts can never be equal.
                    Dim DocCount As Integer = -1
                    Dim InvDocCount As Integer = -2
                    ' A fresh DataSet per category keeps the DocCount and InvDocCount tables from
                    ' holding earlier categories' rows.
                    Dim ds2 As DataSet = New DataSet

                    Sel = "SELECT DISTINCT Documents.aGUID "
                    Sel &= "FROM Categories, Documents "
                    Sel &= "WHERE Categories.id_cat = Documents.id_cat AND Categories.aGUID = '{0}' "


                    Sel = String.Format(Sel, strCategory)


                    cmd.Connection = _ConnDelivery(j)
                    cmd.CommandText = Sel
                    da.SelectCommand = cmd
                    Try
                        da.Fill(ds2, "DocCount")
                        DocCount = ds2.Tables("DocCount").Rows.Count
                    Catch ex As Exception

                    End Try

                    Sel = "SELECT DISTINCT Documents.aGUID "
                    Sel &= "FROM Categories, Documents, Changes "
                    Sel &= "WHERE Categories.id_cat = Documents.id_cat AND Documents.id_doc = Changes.id_doc "
                    Sel &= "AND Categories.aGUID = '{0}' AND Changes.id_change=100 "

                    Sel = String.Format(Sel, strCategory)

                    cmd.Connection = _ConnDelivery(j)
                    cmd.CommandText = Sel
                    da.SelectCommand = cmd
                    Try
                        da.Fill(ds2, "InvDocCount")
                        InvDocCount = ds2.Tables("InvDocCount").Rows.Count
                    Catch ex As Exception

                    End Try

                    If DocCount > 0 AndAlso DocCount = InvDocCount Then 'If ALL documents are invalid!
                        InvalidCats.Add(strCategory, strCategory)
                    End If
                End If

            Next
        Next

    End Sub
    ''' <summary>
    ''' For each installed category, counts its documents in the installed database and those with
    ''' status 1. When both counts are equal and positive, for example 4 and 4, the GUID goes into
    ''' GeneratedCats. The starting values -1 and -2 keep a failed query from matching.
    ''' </summary>
    Private Sub FindCategoriesWithAllPartsGenerated(ByVal tblResult As DataTable, ByRef GeneratedCats As Hashtable)
        Dim cmd As IDbCommand
        Dim da As IDbDataAdapter
        Dim Sel As String = ""
        If Active_DB = ActiveDB.Access Then
            cmd = New OleDbCommand
            da = New OleDbDataAdapter
        Else
            cmd = New SQLClient.SQLCommand
            da = New SQLClient.SQLDataAdapter
        End If


        Dim bIsInstalled As Boolean
        Dim strCategory As String

        GeneratedCats = New Hashtable
        For Each row As DataRow In tblResult.Rows

            strCategory = row("aGUID")
            bIsInstalled = row("Installed")

            If bIsInstalled = True Then
                Dim CatDocCount As Integer = -1
                Dim GeneratedDocCount As Integer = -2
                Dim ds2 As DataSet = New DataSet


                Sel = "SELECT DISTINCT Documents.aGUID "
                Sel &= "FROM Categories, Documents "
                Sel &= "WHERE Categories.id_cat = Documents.id_cat AND Categories.aGUID = '{0}' "

                Sel = String.Format(Sel, strCategory)
                cmd.Connection = _ConnInstalled
                cmd.CommandText = Sel
                da.SelectCommand = cmd
                Try
                    da.Fill(ds2)
                    CatDocCount = ds2.Tables(0).Rows.Count
                Catch ex As Exception

                End Try

                Sel = "SELECT DISTINCT Documents.aGUID "
                Sel &= "FROM Categories, Documents "
                Sel &= "WHERE Categories.id_cat = Documents.id_cat AND Documents.status = 1"

                Sel &= " AND Categories.aGUID = '{0}' "
                Sel = String.Format(Sel, strCategory)
                cmd.Connection = _ConnInstalled
                cmd.CommandText = Sel
                da.SelectCommand = cmd
                ' A new DataSet is required because the unnamed Fill would otherwise append the
                ' generated rows to Tables(0) after the first query's rows.
                ds2 = New DataSet
                Try
                    da.Fill(ds2)
                    GeneratedDocCount = ds2.Tables(0).Rows.Count
                Catch ex As Exception

                End Try

                If CatDocCount > 0 AndAlso CatDocCount = GeneratedDocCount Then 'If ALL documents are generated!
                    GeneratedCats.Add(strCategory, strCategory)
                End If
            End If

        Next

    End Sub
    ''' <summary>
    ''' Relates each delivered document to its installed copies by document GUID. Passing False for
    ''' createConstraints means no uniqueness is required of the parent GUIDs and no parent row is
    ''' required for each child. A category is flagged ForUpdate when any of its documents has a
    ''' higher delivered version than the installed one.
    ''' </summary>
    Private Sub ForUpdateParts(ByVal tblResult As DataTable, ByVal ds As DataSet)


        ' Removing any existing relations lets the relation name be added again without a
        ' duplicate-name error.
        ds.Relations.Clear()
        ds.Relations.Add("relDocGuid", ds.Tables("DeliveryDocs").Columns("DocGuid"), ds.Tables("OldDBDocs").Columns("DocGuid"), False)
        Dim rel As DataRelation = ds.Relations("relDocGuid")

        For Each row As DataRow In rel.ParentTable.Rows
            Dim drChilds() As DataRow = row.GetChildRows("relDocGuid")
            Dim childRow As DataRow
            For Each childRow In drChilds
                Dim VerOldDB As Integer = 0

                ' Dotted installed versions go through SmapVersion.ToInteger, and plain ones are
                ' cast directly, so both are compared as integers.
                If InStr(CType(childRow("DocVersion"), String), ".") > 0 Then
                    Dim InstVersion As New SmapVersion(CType(childRow("DocVersion"), String))
                    VerOldDB = InstVersion.ToInteger
                Else
                    VerOldDB = CType(childRow("DocVersion"), Integer)
                End If

                ' The category GUIDs must match as well as the document GUID, and both versions
                ' must be non-empty. For example, a delivered maximum of 6 against an installed 5
                ' flags the category, while 5 against 5 does not.
                If (CStr(row("CatGuid")) = CStr(childRow("CatGuid"))) And (row("DocVersion").ToString.Length > 0 AndAlso childRow("DocVersion").ToString.Length > 0 AndAlso CInt(row("DocVersion")) > VerOldDB) Then
                    Dim ResultRow As DataRow
                    ResultRow = tblResult.Rows.Find(row("CatGuid"))
                    ResultRow("ForUpdate") = True

                End If
            Next

        Next
    End Sub
    ''' <summary>
    ''' Creates a Category for each Result row not in InvalidCats and copies the row's flags into
    ''' it. Each Category opens its own connection list from the delivery paths. When two rows share
    ''' a branch, the later one is skipped.
    ''' </summary>
    Private Sub CreateCategories(ByVal tblResult As DataTable, ByVal InvalidCats As Hashtable, ByVal CatsWithAllPartsGenerated As Hashtable)
        Dim strGuid As String

        For i As Integer = 0 To tblResult.Rows.Count - 1
            Dim row As DataRow = tblResult.Rows(i)
            Dim c As Category
            strGuid = CType(row("aGUID"), String)
            If Not InvalidCats.Contains(strGuid) Then
                c = New Category(_DeliveryDBPath)
                c.Branch = CType(row("Branch"), String)
                c.GUID = strGuid
                c.Delivered = CType(row("Delivered"), Boolean)
                c.Installed = CType(row("Installed"), Boolean)
                c.ForUpdate = CType(row("ForUpdate"), Boolean)
                c.HasInvalidPart = CType(row("HasInvalidPart"), Boolean)
                c.HasAllPartsGenerated = False
                If CatsWithAllPartsGenerated.ContainsKey(strGuid) Then c.HasAllPartsGenerated = True

                If Not _Categories.ContainsKey(c.Branch) Then
                    _Categories.Add(c.Branch, c)
                End If


            End If
        Next

    End Sub

    ''' <summary>
    ''' Each delivery database overwrites _DeliveredVersion, so the final value comes from the last
    ''' database in the list. Only the first DBconfig row is read, and its Version is taken as an
    ''' integer.
    ''' </summary>
    Private Sub FillDeliveredVersion()

        Dim ds As DataSet
        Dim da As SQLClient.SQLDataAdapter
        Dim cmd As SQLClient.SQLCommand
        Dim dr As DataRow

        For i As Integer = 0 To _ConnDelivery.Count - 1
            ds = New DataSet
            cmd = New SQLClient.SQLCommand
            da = New SQLClient.SQLDataAdapter

            cmd.Connection = _ConnDelivery(i)
            cmd.CommandText = SelectDeliveredVersion
            da.SelectCommand = cmd
            Try
                da.Fill(ds)
            Catch exc As Exception
            End Try
            dr = ds.Tables(0).Rows(0)
            Dim ver As New SmapVersion(CInt(dr("Version")))
            _DeliveredVersion = ver
        Next i
    End Sub



    ''' <summary>
    ''' Searches every delivery database for part names matching the LIKE pattern and returns one
    ''' Document per row, with its GUID as the value. VersionInstalled holds the delivery version,
    ''' using the same text fallback as FillDocs. The keys are new Document instances and Document
    ''' does not override Equals, so the same GUID found in two databases yields two entries.
    ''' </summary>
    Public Function QueryDocs(ByVal partQuery As String, ByVal wholeWord As Boolean, ByVal caseSens As Boolean) As Dictionary(Of Document, String)

        Dim Result As New Dictionary(Of Document, String)
        Dim ds1 As New DataSet

        For i As Integer = 0 To _ConnDelivery.Count - 1
            ' A new command per connection avoids adding a second @partQuery parameter to the same
            ' parameter collection.
            Dim cmd As New SQLClient.SQLCommand
            Dim da As New SQLClient.SQLDataAdapter
            cmd.Connection = _ConnDelivery(i)

            cmd.CommandText = SelectDocByPartName
            cmd.Parameters.AddWithValue("@partQuery", partQuery)
            da.SelectCommand = cmd
            Try
                da.Fill(ds1)
            Catch exc As Exception

            End Try
        Next
        If ds1.Tables.Count > 0 Then
            For i As Integer = 0 To ds1.Tables(0).Rows.Count - 1
                Dim dr As DataRow = ds1.Tables(0).Rows(i)
                Dim doc As New Document(_ConnDelivery)
                Dim IdFile As Integer
                IdFile = CInt(dr("id_file"))
                doc.Partname = CStr(dr("partname"))
                doc.GUID = CStr(dr("DocGuid"))
                doc.CategoryGUID = CStr(dr("CatGuid"))
                Try
                    doc.VersionInstalled = CInt(dr("DocVersion"))
                Catch exc As Exception

                End Try

                If doc.VersionInstalled = 0 Then
                    Dim MyVersion As New SmapVersion(CStr(dr("DocVersion")))
                    doc.VersionInstalled = MyVersion.ToInteger
                End If
                Try
                    Result.Add(doc, doc.GUID)
                Catch exc As Exception

                End Try

            Next
        End If

        Return Result
    End Function
End Class
