' Stand-in for the outside library SMAP6.Base (the host program's base library): the members that
' src/ calls, nothing more. The CAD host's version check is a plain stand-in and the licence client
' stands in for a licence server that always refuses. The DB classes work on the current installed
' database, Settings.DBName, through the connection that DB.Executive.MSSQL.Init opens.
Imports System.Data.SqlClient
Imports System.IO

Namespace SMAP6.Base

    Public NotInheritable Class AppStarter
        ''' <summary>No CAD system runs here: the CAD host's version check always passes.</summary>
        Public Shared Function CheckCADVersion(ByVal showMessage As Boolean) As Boolean
            Return True
        End Function

        ''' <summary>The licence start check: it passes only for a client that holds a granted licence.</summary>
        Public Shared Function StartCheck(ByVal client As Licensing.LicenseClient, ByVal showMessage As Boolean, ByVal checkCategories As Boolean, ByVal moduleName As String) As Boolean
            Return client.Granted
        End Function
    End Class

    Namespace Licensing
        Public Enum LIC_PRODUCTS
            SMAP
            SmartCheck
        End Enum

        ''' <summary>
        ''' Client of a licence server that is not here. This stand-in always refuses: no licence and
        ''' no category licences are ever granted.
        ''' </summary>
        Public Class LicenseClient
            Private _Granted As Boolean = False

            Friend ReadOnly Property Granted() As Boolean
                Get
                    Return _Granted
                End Get
            End Property

            Public Function GetLicense(ByVal products As LIC_PRODUCTS(), ByVal showMessage As Boolean) As Boolean
                _Granted = False
                Return _Granted
            End Function

            Public Function CatLicInfo(ByVal showMessage As Boolean) As String()
                Return New String() {}
            End Function
        End Class
    End Namespace

    ''' <summary>The host's settings, set by its caller.</summary>
    Public NotInheritable Class Settings
        Public Shared DBServer As String
        Public Shared DBName As String
        Public Shared DBServerUser As String
        Public Shared DBServerPwd As String
    End Class

    Public NotInheritable Class LogMan
        ''' <summary>The host's application name, the caption of its message boxes.</summary>
        Public Shared strApp As String = "SmartInstaller"
    End Class

    Public NotInheritable Class Core
        ''' <summary>Tells DB.DBDoc.GetDoc to load the whole document.</summary>
        Public Const DocAll As Integer = 1
    End Class

    Public NotInheritable Class FileServer
        Public Shared Function GetParentFolderName(ByVal path As String) As String
            Return System.IO.Path.GetDirectoryName(path)
        End Function

        Public Shared Function DirectoryExists(ByVal path As String) As Boolean
            Return Directory.Exists(path)
        End Function

        Public Shared Function GetFileName(ByVal path As String) As String
            Return System.IO.Path.GetFileName(path)
        End Function

        Public Shared Function BuildPath(ByVal folder As String, ByVal name As String) As String
            Return System.IO.Path.Combine(folder, name)
        End Function

        Public Shared Function FileExists(ByVal path As String) As Boolean
            Return File.Exists(path)
        End Function
    End Class

    Namespace Document
        Public NotInheritable Class DBCache
            ''' <summary>The host's document-cache switch.</summary>
            Public Shared UseDB As Boolean
        End Class

        ''' <summary>One document of the current installed database.</summary>
        Public Class DBDocument
            Friend ID As Integer

            ''' <summary>Deletes this document, its Documents and lngDoc rows.</summary>
            Public Sub DB_Delete()
                For Each table As String In New String() {"lngDoc", "Documents"}
                    Using cmd As New SqlCommand("DELETE FROM " & table & " WHERE id_doc = @id", DB.Executive.MSSQL.Connection)
                        cmd.Parameters.AddWithValue("@id", ID)
                        cmd.ExecuteNonQuery()
                    End Using
                Next
            End Sub
        End Class
    End Namespace

    Namespace DB
        Public NotInheritable Class DBDoc
            ''' <summary>
            ''' The id_doc of the document with that aGUID whose version, read as a SmapVersion, equals
            ''' version; 0 when there is none.
            ''' </summary>
            Public Shared Function Get_DocID_By_GUIDVer(ByVal guid As String, ByVal version As Integer) As Integer
                Using cmd As New SqlCommand("SELECT id_doc, version FROM Documents WHERE aGUID = @guid", Executive.MSSQL.Connection)
                    cmd.Parameters.AddWithValue("@guid", guid)
                    Using dr As SqlDataReader = cmd.ExecuteReader()
                        While dr.Read()
                            If New CADTeam.Common.SmapVersion(CStr(dr("version"))).ToInteger = version Then Return CInt(dr("id_doc"))
                        End While
                    End Using
                End Using
                Return 0
            End Function

            ''' <summary>Fills doc with the document of that id; this stand-in loads what DB_Delete needs.</summary>
            Public Shared Sub GetDoc(ByVal id As Integer, ByVal doc As Document.DBDocument, ByVal what As Integer)
                Using cmd As New SqlCommand("SELECT id_doc FROM Documents WHERE id_doc = @id", Executive.MSSQL.Connection)
                    cmd.Parameters.AddWithValue("@id", id)
                    doc.ID = CInt(cmd.ExecuteScalar())
                End Using
            End Sub
        End Class

        Public NotInheritable Class DBCat
            ''' <summary>Deletes the categories that hold no document.</summary>
            Public Shared Sub RemoveEmptyCats()
                Using cmd As New SqlCommand("DELETE FROM Categories WHERE id_cat NOT IN (SELECT id_cat FROM Documents)", Executive.MSSQL.Connection)
                    cmd.ExecuteNonQuery()
                End Using
            End Sub
        End Class

        Public NotInheritable Class Administrative
            ''' <summary>True when server names this machine, with or without an instance or port.</summary>
            Public Shared Function IsLocalServer(ByVal server As String, ByVal user As String, ByVal pwd As String) As Boolean
                Dim host As String = server.Split("\"c, ","c)(0).Trim()
                For Each name As String In New String() {".", "(local)", "localhost", "127.0.0.1", Environment.MachineName}
                    If String.Equals(host, name, StringComparison.OrdinalIgnoreCase) Then Return True
                Next
                Return False
            End Function

            ''' <summary>The Data Source for a server name: "." and "(local)" become localhost.</summary>
            Public Shared Function GetNormalizedLocalInstanceString(ByVal server As String) As String
                Dim host As String = server.Split("\"c, ","c)(0)
                If host = "." OrElse host.Equals("(local)", StringComparison.OrdinalIgnoreCase) Then
                    Return "localhost" & server.Substring(host.Length)
                End If
                Return server
            End Function
        End Class

        Namespace Executive
            Public NotInheritable Class MSSQL
                Friend Shared Connection As SqlConnection

                ''' <summary>
                ''' Opens the host's connection to the current installed database: Settings.DBName on
                ''' Settings.DBServer, trusted on this machine, else with the SQL login.
                ''' </summary>
                Public Shared Sub Init()
                    Dim server As String = Administrative.GetNormalizedLocalInstanceString(Settings.DBServer)
                    Dim login As String = "Trusted_Connection=True"
                    If Not Administrative.IsLocalServer(Settings.DBServer, Settings.DBServerUser, Settings.DBServerPwd) Then
                        login = "User ID=" & Settings.DBServerUser & ";Password=" & Settings.DBServerPwd
                    End If
                    If Connection IsNot Nothing Then Connection.Dispose()
                    Connection = New SqlConnection("Data Source=" & server & ";Initial Catalog=" & Settings.DBName & ";Pooling=false;" & login)
                    Connection.Open()
                End Sub
            End Class

            Public NotInheritable Class Access
                ''' <summary>
                ''' The Data Source of the local SQL Server that holds the attached DDB files, read from
                ''' the environment variable SMARTINSTALLER_SQLSERVER (e.g. "127.0.0.1,14330").
                ''' </summary>
                Public Shared Function GetLocalDbConnVersion() As String
                    Return Environment.GetEnvironmentVariable("SMARTINSTALLER_SQLSERVER")
                End Function
            End Class

            Public NotInheritable Class LocalDbSupport
                ''' <summary>The database name under which a DDB file is attached: its full path in upper case.</summary>
                Public Shared Function GetNormalizedNameFromPath(ByVal path As String) As String
                    Return System.IO.Path.GetFullPath(path).ToUpperInvariant()
                End Function

                ''' <summary>Opens the connection; a failure throws.</summary>
                Public Shared Sub TryConnWithSqlLocalDB(ByVal conn As SqlConnection, ByVal retry As Boolean)
                    conn.Open()
                End Sub
            End Class
        End Namespace
    End Namespace

End Namespace
