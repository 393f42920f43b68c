''' <summary>
''' A company database made from BDDBEMRP.sql in a temporary folder (the AscDir of the run),
''' with the entity started on it as the start does, and the remote events it raised.
''' </summary>
Public Class Ambiente
    Implements IDisposable

    ''' <summary>
    ''' Each instance gets its own temporary folder, named with a GUID in "N" form (no dashes). It
    ''' serves as AscDir and holds the database, and Dispose deletes it with its contents.
    ''' </summary>
    Public strDir As String
    Public oApp As CLE__APP
    Public oMenu As CLELBMENU
    Public oEnt As CLEDBEMRP
    ''' <summary>
    ''' Holds every remote event the entity raises, in arrival order. Testi joins their messages so
    ''' a failed assertion shows them.
    ''' </summary>
    Public Eventi As New List(Of NTSEventArgs)

    Public Sub New(Optional ByVal strDitta As String = "PROVA")
        strDir = Path.Combine(Path.GetTempPath(), "mrp" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(strDir)
        oApp = New CLE__APP With {.AscDir = strDir, .strDatabase = Path.Combine(strDir, "ditta.db"), .Ditta = strDitta}
        Using c As New Microsoft.Data.Sqlite.SqliteConnection("Data Source=" & oApp.strDatabase)
            c.Open()
            Using cmd = c.CreateCommand()
                ' The schema script is read from the test output folder and run as one command, on
                ' a connection that is closed before the menu and entity open theirs.
                cmd.CommandText = File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "BDDBEMRP.sql"))
                cmd.ExecuteNonQuery()
            End Using
        End Using
        oMenu = New CLELBMENU
        oMenu.Init(oApp)
        oEnt = New CLEDBEMRP
        ' Subscribed before Init, so events raised while the entity starts are recorded too.
        AddHandler oEnt.RemoteEvent, Sub(s, e) Eventi.Add(e)
        oEnt.Init(oApp, Nothing, oMenu, "", False, "", "")
    End Sub

    Public Sub Sql(ByVal strSQL As String, ByVal ParamArray aParam() As Object)
        oEnt.oCldEmrp.EseguiComando(strSQL, aParam)
    End Sub

    Public Function Tab(ByVal strSQL As String, ByVal ParamArray aParam() As Object) As DataTable
        Return oEnt.oCldEmrp.ApriTabella(strSQL, aParam)
    End Function

    ''' <summary>Writes a parameter file in AscDir.</summary>
    Public Sub FileParametri(ByVal strNome As String, ByVal ParamArray aRighe() As String)
        File.WriteAllLines(Path.Combine(strDir, strNome), aRighe)
    End Sub

    Public Function Testi() As String
        Return String.Join(vbLf, Eventi.Select(Function(e) e.Message))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Both data objects' connections are closed and the pools cleared so the file is released.
        ' A delete that still fails is ignored.
        oEnt.oCldEmrp.oConn.Close()
        oMenu.ocldBase.oConn.Close()
        Microsoft.Data.Sqlite.SqliteConnection.ClearAllPools()
        Try
            Directory.Delete(strDir, True)
        Catch
        End Try
    End Sub
End Class
