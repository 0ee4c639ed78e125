' Updates or reinstalls catalog categories in the configured database from one or more DDB files.
' Update checks the CAD version and licence, and CheckDDBContent attaches each DDB to the local
' SQL Server instance. Update then gives every category of a SmartInstallerDB an installation type
' derived from the requested mode. FillAllDocuments turns category types into per-document Add and
' Remove flags through SetDocumentsAction4WholeCategory and collects them in the AddDocuments and
' RemoveDocuments collections. DocsExecution then registers the grouped files once for each DDB
' and deletes the installed versions of removed documents.
Option Strict Off
Option Explicit On

Imports SMAP6.Base
Imports SMAP6.Base.DB
Imports SMAP6.Utilities

''' <summary>
''' State comes from New; Update is the only entry point and runs CheckDDBContent, FillDocs per
''' category, then Instalation, which calls FillAllDocuments before DocsExecution.
''' </summary>
Public Class Updater
    ''' <summary>Filled with names of DDB date used for reinstall of IDB</summary>
    Private srcDDBList As List(Of String)
    ''' <summary>
    ''' Nothing until Update replaces it with "xse219_" plus the configured DB name;
    ''' FillAllDocuments compares it, ignoring case, with that default to decide whether installed
    ''' documents must be reloaded.
    ''' </summary>
    Private srcDbName As String
    ''' <summary>
    ''' Passed to the progress form in DocsExecution; Nothing turns logging off there.
    ''' </summary>
    Private logFile As String

    ''' <summary>
    ''' srcDDBList holds DDB file paths; every per-DDB loop walks it by index, so its order is the
    ''' order in which files are attached and registered.
    ''' </summary>
    Public Sub New(ByVal srcDDBList As List(Of String), Optional ByVal srcDbName As String = Nothing, Optional ByVal logFile As String = Nothing)
        Me.srcDDBList = srcDDBList
        Me.srcDbName = srcDbName
        Me.logFile = logFile

    End Sub

    ''' <summary>
    ''' Only categories that are delivered, installed and flagged ForUpdate get Update; all others
    ''' get NoChange.
    ''' </summary>
    Public Function UpdateNew() As Boolean
        Console.WriteLine("Running UpdateNew ..." & Environment.NewLine)
        Return Update(SmartInstallerDB.CatToInstal.UpdateNew)
    End Function

    ''' <summary>
    ''' Every category that is both delivered and installed keeps the Update type.
    ''' </summary>
    Public Function UpdateAll() As Boolean
        Console.WriteLine("Running UpdateAll ..." & Environment.NewLine)
        Return Update(SmartInstallerDB.CatToInstal.Update)
    End Function

    ''' <summary>
    ''' Every delivered category gets UpdateAdd, installed or not; undelivered ones get NoChange.
    ''' </summary>
    Public Function AddAndUpdateAll() As Boolean
        Console.WriteLine("Running AddAndUpdateAll ..." & Environment.NewLine)
        Return Update(SmartInstallerDB.CatToInstal.UpdateAdd)
    End Function

    ''' <summary>
    ''' Returns False, the default Boolean value, when the CAD version check fails, when StartCheck
    ''' fails, or through Res4Exit when licensing fails; otherwise it returns the result of
    ''' Instalation.
    ''' </summary>
    Public Function Update(ByVal type As SmartInstallerDB.CatToInstal) As Boolean

        ' Exit Function leaves the Boolean result at its default, False.
        If AppStarter.CheckCADVersion(True) = False Then : Exit Function : End If

        Dim clsLicense As New SMAP6.Base.Licensing.LicenseClient
        Dim result As Boolean = False
        Try
            ' A refused licence is tolerated while CatLicInfo still returns entries; only an empty
            ' result or an exception from licensing ends with False.
            If Not clsLicense.GetLicense({Base.Licensing.LIC_PRODUCTS.SMAP, Base.Licensing.LIC_PRODUCTS.SmartCheck}, True) Then
                If clsLicense.CatLicInfo(True).Length = 0 Then
                    result = False
                    GoTo Res4Exit
                End If
            End If
        Catch ex As Exception
            result = False
            GoTo Res4Exit
        End Try
        If Not AppStarter.StartCheck(clsLicense, True, True, "DB Admin") Then
            Return False
        End If
        If srcDbName Is Nothing Then
            srcDbName = "xse219_" & Base.Settings.DBName
        End If

        ' Runs before SmartInstallerDB is created, so the DDBs are attached under their normalized
        ' names when it opens them.
        CheckDDBContent()

        Dim oDB As New SmartInstallerDB(srcDDBList, Base.Settings.DBServer, srcDbName, Base.Settings.DBServerUser, Base.Settings.DBServerPwd)
        ' fix problem with CancelGenerated updated document vesion installed 23 not in other not loaded categories
        Dim DictionaryEntryItem As DictionaryEntry
        Dim CategoryItem As SmartInstallerDB.Category
        ' Each category starts from SetByUser True, CancelGenerated False and type Update, and the
        ' mode then narrows the type. Example: in UpdateNew mode, a category that is Delivered and
        ' Installed but not ForUpdate ends as NoChange.
        For Each DictionaryEntryItem In oDB.Categories
            CategoryItem = CType(DictionaryEntryItem.Value, SmartInstallerDB.Category)
            If CategoryItem IsNot Nothing Then
                CategoryItem.SetByUser = True
                CategoryItem.CancelGenerated = False
                CategoryItem.InstallationType = SmartInstallerDB.CatToInstal.Update
                Select Case type
                    Case SmartInstallerDB.CatToInstal.NoChange
                        CategoryItem.CancelGenerated = False
                        CategoryItem.InstallationType = type
                    Case SmartInstallerDB.CatToInstal.NoChangeForGenerated
                        CategoryItem.CancelGenerated = True
                        If Not CategoryItem.InstallationType = SmartInstallerDB.CatToInstal.NoChangeForGenerated Then
                            CategoryItem.OldSetByUser = CategoryItem.SetByUser
                            CategoryItem.OldInstallationType = CategoryItem.InstallationType
                        End If
                        CategoryItem.InstallationType = type
                    Case SmartInstallerDB.CatToInstal.Update
                        If CategoryItem.Delivered And CategoryItem.Installed Then
                            CategoryItem.InstallationType = type
                        Else
                            CategoryItem.InstallationType = SmartInstallerDB.CatToInstal.NoChange
                        End If

                    Case SmartInstallerDB.CatToInstal.UpdateNew
                        'UpdateNew
                        If CategoryItem.Delivered And CategoryItem.Installed And CategoryItem.ForUpdate Then
                            CategoryItem.InstallationType = SmartInstallerDB.CatToInstal.Update
                        Else
                            CategoryItem.InstallationType = SmartInstallerDB.CatToInstal.NoChange
                        End If
                    Case SmartInstallerDB.CatToInstal.UpdateAdd
                        ' delivered
                        If CategoryItem.Delivered Then
                            CategoryItem.InstallationType = type
                        Else
                            CategoryItem.InstallationType = SmartInstallerDB.CatToInstal.NoChange
                        End If
                    Case SmartInstallerDB.CatToInstal.Remove
                        If CategoryItem.Installed Then
                            CategoryItem.InstallationType = type
                        Else
                            CategoryItem.InstallationType = SmartInstallerDB.CatToInstal.NoChange
                        End If
                End Select
            End If
            ' With Changed True, FillDocs recomputes document flags only for categories whose
            ' documents are already loaded; unloaded categories are handled in FillAllDocuments.
            FillDocs(CategoryItem, False, False, True)
        Next
        ' RemoveEmptyCats runs whether Instalation succeeded or not.
        result = Instalation(oDB)
        DBCat.RemoveEmptyCats()
        Return result
Res4Exit:
        Return result
    End Function

    ''' <summary>
    ''' True only when both FillAllDocuments and DocsExecution succeed; if filling fails, the
    ''' function returns its default False.
    ''' </summary>
    Private Function Instalation(ByVal oDB As SmartInstallerDB) As Boolean
        If FillAllDocuments(oDB) Then
            If DocsExecution(oDB) Then
                Instalation = True
            Else
                Instalation = False
            End If
        End If
    End Function

    ''' <summary>
    ''' Recreates the three document collections on each call, so nothing from an earlier run
    ''' carries over. It loads documents only for categories that need them and sorts each document
    ''' into the add or remove list.
    ''' </summary>
    Private Function FillAllDocuments(ByVal oDB As SmartInstallerDB) As Boolean

        oDB.AddDocuments = New Collection
        oDB.RemoveDocuments = New Collection
        oDB.UpdateDocuments = New Collection
        Dim DocumentGUIDItem As Object
        Dim DictionaryEntryItem As DictionaryEntry
        Dim CategoryItem As SmartInstallerDB.Category
        Dim DictionaryEntryItem2 As DictionaryEntry
        Dim DocumentItem As SmartInstallerDB.Document
        Dim ProgressText As String = CADTeam.Common.Singleton(Of CADTeam.Common.LRS).Instance("siCatPrepare", "#<siCatPrepare>")
        Dim i As Integer
        Dim needReload As Boolean = False ' if we update DB and DDB contains some documents not deiliwered in DDB but deliwered in other DB, we have to load SI structure more widelly
        ' for this pruposes is necesary create pseudo list of documents-changes as in DB dialog
        ' check db and document for delete
        Dim defaultSrcDbName As String

        defaultSrcDbName = "xse219_" & Base.Settings.DBName
        ' A source other than the default "xse219_" DB means an installed database is used.
        ' Installed documents whose delivered version is absent must then be re-added from their
        ' installed multipar, so their categories are loaded too.
        If srcDbName.ToLower <> defaultSrcDbName.ToLower Then
            needReload = True '- we use IDB and change only addedd and removed items
        Else
            needReload = False ' for reinstall
        End If
        i = 0
        Dim CancelGenerated As Boolean
        For Each DictionaryEntryItem In oDB.Categories

            CategoryItem = CType(DictionaryEntryItem.Value, SmartInstallerDB.Category)
            CancelGenerated = False
            ' vbCr returns to the start of the console line, so the counter overwrites itself,
            ' e.g. "3 from 40".
            Console.Write(vbCr & (i + 1).ToString & " from " & oDB.Categories.Count.ToString)

            i += 1
            ' Documents are loaded only when not yet loaded and the category has work to do: a
            ' type other than NoChange, an invalid part, or installed documents in reload mode.
            If CategoryItem.Documents Is Nothing And (CategoryItem.InstallationType <> SmartInstallerDB.CatToInstal.NoChange Or CategoryItem.HasInvalidPart Or (needReload And CategoryItem.Installed)) Then
                ' A NoChangeForGenerated category whose previous type was NoChange is loaded only
                ' for reload or invalid parts; all other cases load directly.
                If CategoryItem.InstallationType <> SmartInstallerDB.CatToInstal.NoChangeForGenerated Or CategoryItem.OldInstallationType <> SmartInstallerDB.CatToInstal.NoChange Then
                    CategoryItem.LoadDocs(False)
                    CancelGenerated = True
                Else
                    If (needReload And CategoryItem.Installed) OrElse CategoryItem.HasInvalidPart Then
                        CategoryItem.LoadDocs(False)
                        CancelGenerated = True
                    End If
                End If
            End If
            If Not CategoryItem.Documents Is Nothing Then
                ' CancelGenerated is set only when the documents were loaded in this pass, so
                ' their flags have not yet been computed.
                If CancelGenerated Then
                    ' do not load all DB categories for generated, only update deliveredchanged
                    SetDocumentsAction4WholeCategory(CategoryItem)
                End If
                ' Each document goes to at most one list: Add takes precedence over Remove, and
                ' installed documents are re-added from their installed multipar only in reload
                ' mode.
                For Each DocumentGUIDItem In CategoryItem.Documents
                    DictionaryEntryItem2 = CType(DocumentGUIDItem, DictionaryEntry)
                    DocumentItem = CType(DictionaryEntryItem2.Value, SmartInstallerDB.Document)
                    ' document for add to docs to install
                    If DocumentItem.Add Then
                        Add2AddDocs(oDB, DocumentItem)
                    ElseIf DocumentItem.Remove Then
                        ' add to docs for removing
                        oDB.RemoveDocuments.Add(DocumentItem, DocumentItem.GUID)
                        ' cancel generated and installed document version loaded from DB not DDB 
                    ElseIf needReload And DocumentItem.Installed Then 'not loaded some another document (refered parts)
                        Add2AddDocsOld(oDB, DocumentItem)
                    End If
                Next
            End If
        Next
        ' Always True; a failure inside the loop surfaces as an exception, not as False.
        Return True
    End Function
    ''' <summary>
    ''' Groups document GUIDs by multipar file name, with one Multipar per name, keyed by that name.
    ''' Example: documents A and B both in "x.mul" give one entry "x.mul" holding GUIDs A and B.
    ''' </summary>
    Private Sub Add2AddDocs(ByVal oDB As SmartInstallerDB, ByVal Document As SmartInstallerDB.Document)
        If oDB.AddDocuments.Contains(Document.Multiparname) Then
            For Each tmpMUL As SMAP6.Utilities.SMARTINSTALLER.Multipar In oDB.AddDocuments
                If tmpMUL.Name = Document.Multiparname Then
                    Try
                        ' A GUID already in the group makes Add throw; the exception is swallowed,
                        ' so duplicates are dropped.
                        tmpMUL.GUIDs.Add(Document.GUID, Document.GUID)
                    Catch ex As Exception

                    End Try
                    Exit Sub
                End If
            Next
        Else
            Dim MUL As New SMAP6.Utilities.SMARTINSTALLER.Multipar
            MUL.Name = Document.Multiparname
            MUL.GUIDs.Add(Document.GUID, Document.GUID)
            oDB.AddDocuments.Add(MUL, MUL.Name)
        End If
    End Sub
    ''' <summary>
    ''' Same grouping as Add2AddDocs, but keyed by the multipar the installed version came from, so
    ''' reload mode re-registers the file that is already installed.
    ''' </summary>
    Private Sub Add2AddDocsOld(ByVal oDB As SmartInstallerDB, ByVal Document As SmartInstallerDB.Document)
        If oDB.AddDocuments.Contains(Document.InstalledMultipar) Then
            For Each tmpMUL As SMAP6.Utilities.SMARTINSTALLER.Multipar In oDB.AddDocuments
                If tmpMUL.Name = Document.InstalledMultipar Then
                    Try
                        tmpMUL.GUIDs.Add(Document.GUID, Document.GUID)
                    Catch ex As Exception

                    End Try
                    Exit Sub
                End If
            Next
        Else
            Dim MUL As New SMAP6.Utilities.SMARTINSTALLER.Multipar
            MUL.Name = Document.InstalledMultipar
            MUL.GUIDs.Add(Document.GUID, Document.GUID)
            oDB.AddDocuments.Add(MUL, MUL.Name)
        End If
    End Sub
    ''' <summary>
    ''' For each DDB it registers the grouped add files found in that DDB's folder and then deletes
    ''' removed documents. Only folder checks and delete errors affect the result.
    ''' </summary>
    Private Function DocsExecution(ByVal oDB As SmartInstallerDB) As Boolean
        Dim ItemNumber As Integer

        ' first perform only Add and delete
        DB.Executive.MSSQL.Init()
        Dim FileList As New Collection
        Dim flciItem As SMAP6.Utilities.SMARTINSTALLER.Multipar
        Dim docFileName As String
        Dim shortFileName As String
        Dim ddbFolderName As String
        Dim allDeleted As Boolean = True
        ' Both the registration and the removal steps sit inside this loop, so they run once per
        ' DDB in srcDDBList.
        For ItemNumber = 0 To srcDDBList.Count - 1
            If oDB.AddDocuments.Count > 0 Then
                ' Update files
                FileList = New Collection
                ddbFolderName = Base.FileServer.GetParentFolderName(srcDDBList(ItemNumber))
                ' A missing DDB folder ends the whole method with False, skipping removals for
                ' this DDB and all later ones.
                If Not Base.FileServer.DirectoryExists(ddbFolderName) Then

                    Return False

                End If
                For Each flciItem In oDB.AddDocuments
                    shortFileName = Base.FileServer.GetFileName(flciItem.Name)
                    ' A name that already contains a folder is used as it stands; a bare file name
                    ' is resolved in this DDB's folder. Name keeps the bare name, so each later DDB
                    ' resolves it in its own folder; the list gets an entry under the full path.
                    If shortFileName <> flciItem.Name Then
                        docFileName = flciItem.Name
                    Else
                        docFileName = Base.FileServer.BuildPath(ddbFolderName, flciItem.Name)
                    End If
                    ' Files that do not exist for this DDB are skipped silently; a later DDB may
                    ' still supply them.
                    If Base.FileServer.FileExists(docFileName) Then
                        Dim fileItem As New SMAP6.Utilities.SMARTINSTALLER.Multipar
                        fileItem.Name = docFileName
                        fileItem.GUIDs = flciItem.GUIDs
                        FileList.Add(fileItem)
                    End If
                Next
                Document.DBCache.UseDB = False
                Document.DBCache.UseDB = True
                ' Logging is on only when a log path was given to New.
                Dim writeLog As Boolean = logFile IsNot Nothing
                Dim frmProgress As New Utilities.frmProgress(CADTeam.Common.Singleton(Of CADTeam.Common.LRS).Instance("DBA.SI.InstallProcess", "#<DBA.SI.InstallProcess>"), writeLog, logFile)

                If FileList.Count > 0 Then
                    frmProgress.Register_SMART(FileList, True, srcDDBList(ItemNumber))
                    ' A failed registration shows a warning but leaves the returned value
                    ' unchanged.
                    If Not frmProgress.SmartInstallerResultOK Then
                        ' there is new added files, but here is some problem !!!
                        Dim messageText As String = CADTeam.Common.Singleton(Of CADTeam.Common.LRS).Instance("siOneofFilesNotinSTDfolder", "#<siOneofFilesNotinSTDfolder>")

                        MessageBox.Show(messageText, Base.LogMan.strApp, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

                    End If
                End If
                ' Lets the UI process pending messages before the removal step.
                Application.DoEvents()
            End If

            ' remove removed files
            ' find db and remove 
            ' remove multiparts wich is one item of Removed document
            Dim DocumentItem As SmartInstallerDB.Document
            For Each DocumentItem In oDB.RemoveDocuments
                Dim RemDoc As New Document.DBDocument
                Dim remDocID As Integer = -1
                ' The lookup uses the installed version, so only that version is deleted. An id of
                ' 0 or less means it is not in the DB. A delete error makes the result False; the
                ' other removals still run.
                remDocID = DB.DBDoc.Get_DocID_By_GUIDVer(DocumentItem.GUID, DocumentItem.VersionInstalled)
                If remDocID > 0 Then
                    DB.DBDoc.GetDoc(remDocID, RemDoc, Base.Core.DocAll)
                    Try
                        RemDoc.DB_Delete()
                    Catch ex As Exception
                        allDeleted = False
                    End Try
                End If
            Next
        Next

        ' True when srcDDBList is empty or every delete that was attempted succeeded.
        Return allDeleted

    End Function

    ''' <summary>
    ''' Makes each DDB file available on the local SQL Server under its normalized name. A database
    ''' of that name backed by a different file is detached before the DDB is attached. Any
    ''' exception stops the loop and returns False.
    ''' </summary>
    Private Function CheckDDBContent() As Boolean
        Dim DDBOK As Boolean = True
        Dim myDataSet As New DataSet
        Dim oSqlCmd As New SqlClient.SqlCommand
        Dim oSqlAdap As New SqlClient.SqlDataAdapter
        Dim CONN_STRING_SHORT As String
        Dim dbVersion As String = DB.Executive.Access.GetLocalDbConnVersion
        ' {0} is later filled with the normalized database name.
        CONN_STRING_SHORT = "Data Source=" & dbVersion & ";Initial Catalog={0};Integrated Security=True"

        Dim ItemNumber As Integer
        Dim srcDbName, neededName As String

        Try
            For ItemNumber = 0 To srcDDBList.Count - 1
                ' Set connection string for source database

                srcDbName = String.Format(CONN_STRING_SHORT, DB.Executive.LocalDbSupport.GetNormalizedNameFromPath(srcDDBList(ItemNumber)))
                neededName = DB.Executive.LocalDbSupport.GetNormalizedNameFromPath(srcDDBList(ItemNumber))

                'OPEN destination database connection
                Dim DestConn As New SqlClient.SqlConnection(String.Concat("Data Source=", dbVersion, ";Initial Catalog=master;Integrated Security=True"))
                Dim DestCmd As SqlClient.SqlCommand
                Try
                    ' Checks and detachment run against master, because the target database may
                    ' not exist yet.
                    DB.Executive.LocalDbSupport.TryConnWithSqlLocalDB(DestConn, False)
                    DestCmd = New SqlClient.SqlCommand
                    Try
                        DestCmd.Connection = DestConn

                        ' The name is passed as a parameter, so it needs no quoting here.
                        DestCmd.CommandText = "SELECT COUNT(*) FROM sys.databases WHERE name= @name"
                        DestCmd.Parameters.AddWithValue("@name", neededName)
                        Dim existCount As Object = DestCmd.ExecuteScalar()
                        If (existCount IsNot Nothing) AndAlso CInt(existCount) > 0 Then
                            'DB exists in server. Need to test if DB file is same
                            DestCmd.CommandText = String.Format("select physical_name from [{0}].sys.database_files where UPPER(type_desc) = 'ROWS'", neededName.Replace("]", "]]"))
                            Dim physicalNameObj As Object = Nothing
                            Try
                                physicalNameObj = DestCmd.ExecuteScalar()
                            Catch
                                physicalNameObj = Nothing
                            End Try
                            ' Detaches when the data file cannot be read or differs, ignoring
                            ' case, from the DDB path. Example: same name, but the file lies in
                            ' another folder.
                            If (physicalNameObj Is Nothing) OrElse ((physicalNameObj IsNot Nothing) AndAlso (Not physicalNameObj.ToString.Equals(srcDDBList(ItemNumber), StringComparison.OrdinalIgnoreCase))) Then
                                'detach DB from SQL server
                                Try
                                    ' OFFLINE WITH ROLLBACK IMMEDIATE ends other sessions first so
                                    ' the detach can proceed; failures here are ignored and the
                                    ' attach is still attempted.
                                    DestCmd.CommandText = String.Format("ALTER DATABASE [{0}] SET OFFLINE WITH ROLLBACK IMMEDIATE;exec sp_detach_db @dbname = @name", neededName.Replace("]", "]]"))
                                    DestCmd.ExecuteNonQuery()
                                Catch
                                End Try
                            End If
                        End If
                    Finally
                        If (DestCmd IsNot Nothing) Then DestCmd.Dispose()
                    End Try
                Finally
                    If (DestConn IsNot Nothing) Then DestConn.Dispose()
                End Try
                ' Open connection for source DB
                If DDBOK Then
                    'Try to attach DDB to DB
                    Dim ConnString As String = _
                                        String.Format(
                       "Data Source=" & dbVersion & ";AttachDbFilename={0};Initial Catalog={1};Integrated Security=True",
                                         srcDDBList(ItemNumber),
                                      neededName)
                    ' Opening a connection with AttachDbFilename asks the server to attach the DDB
                    ' file under neededName.
                    Dim AttachConn As New SqlClient.SqlConnection(ConnString)

                    Try
                        DB.Executive.LocalDbSupport.TryConnWithSqlLocalDB(AttachConn, False)
                    Finally
                        If (AttachConn IsNot Nothing) Then AttachConn.Dispose()
                    End Try
                End If
            Next

        Catch ex As Exception
            ' One failing DDB stops processing of all remaining DDBs.
            DDBOK = False
        End Try

        Return DDBOK

    End Function

    ''' <summary>
    ''' Recomputes flags only when the category's documents are already loaded and Changed is True;
    ''' CancelGenerated is a local that stays False. The function returns its default False.
    ''' </summary>
    Private Function FillDocs(ByVal Category As SmartInstallerDB.Category, _
                          ByVal Load As Boolean, _
                          ByVal Show As Boolean, _
                          ByVal Changed As Boolean) As Boolean
        Dim CancelGenerated As Boolean = False

        If Not Category.Documents Is Nothing Then

            If Changed Or CancelGenerated Then
                SetDocumentsAction4WholeCategory(Category)
            End If
        End If

    End Function
    ''' <summary>
    ''' Sets Add and Remove for every document in a loaded category. Invalid documents are always
    ''' removed. With CancelGenerated, generated documents are left alone and the others follow
    ''' OldInstallationType; otherwise all documents follow InstallationType.
    ''' </summary>
    Private Sub SetDocumentsAction4WholeCategory(ByRef Category As SmartInstallerDB.Category)
        Dim GrdDocumentsGUIDItem As DictionaryEntry

        For Each GrdDocumentsGUIDItem In Category.Documents
            Dim Document As SmartInstallerDB.Document = CType(GrdDocumentsGUIDItem.Value, SmartInstallerDB.Document)

            ' Checked first, so an invalid document is removed whatever the category type.
            If Document.Invalid Then
                Document.Remove = True
                Document.Add = False
            Else
                ' Unlike the else branch, this branch does not clear Add and Remove first, so
                ' earlier flags stay on documents that no case matches.
                If Category.CancelGenerated Then


                    If Document.Generated Then
                        Document.Remove = False
                        Document.Add = False
                    Else

                        Select Case Category.OldInstallationType
                            Case SmartInstallerDB.CatToInstal.UpdateAdd
                                If Document.Delivered Then
                                    Document.Add = True
                                    Document.Remove = False
                                End If
                            Case SmartInstallerDB.CatToInstal.Update
                                Dim Ver2Update As Boolean = False
                                Dim ChangeItem As SmartInstallerDB.Change
                                Try
                                    For Each ChangeItem In Document.Changes
                                        ' A document needs an update when any change is newer than
                                        ' the installed version. Example: installed version 3 with
                                        ' changes 2 and 4 gives True at change 4; a change whose
                                        ' version cannot be converted ends the scan with the flag
                                        ' unchanged.
                                        If ChangeItem.Version.ToInteger > Document.VersionInstalled Then
                                            Ver2Update = True
                                            Exit For
                                        End If
                                    Next

                                Catch ex As Exception
                                End Try
                                ' And binds tighter than Or: (Ver2Update And ForUpdate) Or
                                ' OldSetByUser, all within installed and delivered.
                                If Document.Installed And Document.Delivered And (Ver2Update And Category.ForUpdate Or Category.OldSetByUser) Then
                                    Document.Add = True
                                    Document.Remove = False
                                End If
                            Case SmartInstallerDB.CatToInstal.Remove
                                If Document.Installed Then
                                    Document.Remove = True
                                    Document.Add = False
                                End If
                        End Select
                    End If
                Else
                    ' Cleared first, so any type without a matching case leaves the document
                    ' untouched by the install.
                    Document.Add = False
                    Document.Remove = False
                    Select Case Category.InstallationType
                        Case SmartInstallerDB.CatToInstal.UpdateAdd
                            If Document.Delivered Then
                                Document.Add = True
                                Document.Remove = False
                            End If
                        Case SmartInstallerDB.CatToInstal.Update
                            Dim Ver2Update As Boolean = False
                            Dim ChangeItem As SmartInstallerDB.Change
                            Try
                                For Each ChangeItem In Document.Changes
                                    If ChangeItem.Version.ToInteger > Document.VersionInstalled Then
                                        Ver2Update = True
                                        Exit For
                                    End If
                                Next

                            Catch ex As Exception
                            End Try
                            ' Update sets SetByUser to True on every category, so along that path
                            ' every installed and delivered document is added, whatever its
                            ' versions.
                            If Document.Installed And Document.Delivered And (Ver2Update And Category.ForUpdate Or Category.SetByUser) Then
                                Document.Add = True
                                Document.Remove = False
                            End If
                        Case SmartInstallerDB.CatToInstal.Remove
                            If Document.Installed Then
                                Document.Remove = True
                                Document.Add = False
                            End If
                    End Select
                End If
            End If
        Next
    End Sub

End Class
