' Stand-in for the outside library SMAP6.Utilities: the progress window and the registration of
' part documents into the current installed database (Settings.DBName), the members that src/
' calls and nothing more.
Imports System.Data.SqlClient
Imports System.IO
Imports SMAP6.Base
Imports SMAP6.Base.DB.Executive

Namespace SMAP6.Utilities

    ''' <summary>A progress window: a title, a text line and a progress bar.</summary>
    Public Class frmProgress
        Inherits Form

        Private ReadOnly lblText As New Label With {.Dock = DockStyle.Top, .Height = 30}
        Private ReadOnly barProgress As New ProgressBar With {.Dock = DockStyle.Bottom}
        Private ReadOnly _WriteLog As Boolean
        Private ReadOnly _LogFile As String
        Private _SmartInstallerResultOK As Boolean

        Public Sub New(ByVal title As String, ByVal writeLog As Boolean, ByVal logFile As String)
            Text = title
            _WriteLog = writeLog
            _LogFile = logFile
            ClientSize = New Drawing.Size(400, 60)
            FormBorderStyle = FormBorderStyle.FixedDialog
            StartPosition = FormStartPosition.CenterScreen
            Controls.Add(lblText)
            Controls.Add(barProgress)
        End Sub

        ''' <summary>True when the last Register_SMART registered every GUID it was given.</summary>
        Public ReadOnly Property SmartInstallerResultOK() As Boolean
            Get
                Return _SmartInstallerResultOK
            End Get
        End Property

        ''' <summary>Starts a count from 0 to maximum. The third argument has no use in this window.</summary>
        Public Sub NumericProgress(ByVal title As String, ByVal maximum As Integer, ByVal cancelable As Boolean)
            Text = title
            barProgress.Maximum = maximum
            barProgress.Value = 0
        End Sub

        Public Sub ShowProgress(ByVal text As String, ByVal value As Integer)
            lblText.Text = text
            barProgress.Value = value
            Application.DoEvents()
        End Sub

        ''' <summary>
        ''' Registers the documents of each part file (Multipar.Name, its full path) into the current
        ''' installed database, reading them from the DDB attached under ddbPath's normalized name.
        ''' A GUID the DDB lacks is left as the current database holds it; it fails only when the
        ''' current database lacks it too.
        ''' </summary>
        Public Sub Register_SMART(ByVal files As Collection, ByVal show As Boolean, ByVal ddbPath As String)
            Dim count As Integer = 0
            For Each part As SMARTINSTALLER.Multipar In files
                count += part.GUIDs.Count
            Next
            NumericProgress(Text, count, False)
            If show Then Me.Show()
            _SmartInstallerResultOK = True
            count = 0
            Using ddb As New SqlConnection("Data Source=" & Access.GetLocalDbConnVersion() & ";Initial Catalog=" & LocalDbSupport.GetNormalizedNameFromPath(ddbPath) & ";Integrated Security=True")
                ddb.Open()
                For Each part As SMARTINSTALLER.Multipar In files
                    For Each guid As String In part.GUIDs
                        count += 1
                        ShowProgress(guid, count)
                        If RegisterDocument(ddb, guid, part.Name) Then
                            If _WriteLog Then File.AppendAllText(_LogFile, guid & vbTab & part.Name & Environment.NewLine)
                        ElseIf CInt(Installed("SELECT COUNT(*) FROM Documents WHERE aGUID = @guid", "@guid", guid)) = 0 Then
                            _SmartInstallerResultOK = False
                        End If
                    Next
                Next
            End Using
        End Sub

        ''' <summary>Writes one delivered document, replacing an installed copy of the same GUID.</summary>
        Private Function RegisterDocument(ByVal ddb As SqlConnection, ByVal guid As String, ByVal path As String) As Boolean
            Dim row As New Dictionary(Of String, Object)
            Using cmd As New SqlCommand("SELECT Categories.aGUID AS cat, branch, scatalog, version, partname, id_file FROM Documents, Categories, PartNames " &
                                        "WHERE Documents.id_cat = Categories.id_cat AND Documents.id_part = PartNames.id_part AND Documents.aGUID = @guid", ddb)
                cmd.Parameters.AddWithValue("@guid", guid)
                Using dr As SqlDataReader = cmd.ExecuteReader()
                    If Not dr.Read() Then Return False
                    For i As Integer = 0 To dr.FieldCount - 1
                        row("@" & dr.GetName(i)) = dr(i)
                    Next
                End Using
            End Using
            row("@guid") = guid
            row("@path") = path
            row("@version") = CStr(row("@version"))
            If Installed("SELECT id_cat FROM Categories WHERE aGUID = @cat", "@cat", row("@cat")) Is Nothing Then
                Installed("INSERT INTO Categories (id_cat, aGUID, branch, scatalog) SELECT COALESCE(MAX(id_cat), 0) + 1, @cat, @branch, @scatalog FROM Categories", row)
            End If
            row("@id_cat") = Installed("SELECT id_cat FROM Categories WHERE aGUID = @cat", "@cat", row("@cat"))
            Installed("DELETE FROM lngDoc WHERE id_doc IN (SELECT id_doc FROM Documents WHERE aGUID = @guid)", row)
            Installed("DELETE FROM Documents WHERE aGUID = @guid", row)
            Installed("INSERT INTO Documents (id_doc, id_cat, aGUID, version, Partname, id_file, SourceFilePath, FilePath, Status) " &
                      "SELECT COALESCE(MAX(id_doc), 0) + 1, @id_cat, @guid, @version, @partname, @id_file, @path, @path, 0 FROM Documents", row)
            ' The DDB names no language: the lngDoc row takes language 0.
            Installed("INSERT INTO lngDoc (id_doc, id_lang) SELECT id_doc, 0 FROM Documents WHERE aGUID = @guid", row)
            Return True
        End Function

        Private Shared Function Installed(ByVal sql As String, ByVal name As String, ByVal value As Object) As Object
            Return Installed(sql, New Dictionary(Of String, Object) From {{name, value}})
        End Function

        ''' <summary>Runs sql on the current installed database with the given parameters.</summary>
        Private Shared Function Installed(ByVal sql As String, ByVal values As Dictionary(Of String, Object)) As Object
            Using cmd As New SqlCommand(sql, MSSQL.Connection)
                For Each value As KeyValuePair(Of String, Object) In values
                    cmd.Parameters.AddWithValue(value.Key, value.Value)
                Next
                Return cmd.ExecuteScalar()
            End Using
        End Function
    End Class

    Namespace SMARTINSTALLER
        ''' <summary>One part file and the GUIDs of the documents to register from it.</summary>
        Public Class Multipar
            Public Name As String
            Public GUIDs As New Collection
        End Class
    End Namespace

End Namespace
