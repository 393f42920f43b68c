''' <summary>
''' The batch MRP run: dotnet run --project src -- &lt;company database file&gt; &lt;company code&gt; [batch parameters]
''' </summary>
Public Module BSDBEMRP

    Public Function Main(ByVal args() As String) As Integer
        ' The run needs at least the database file and the company code; with fewer it prints the
        ' usage line and exits with code 1.
        If args.Length < 2 Then
            Console.Error.WriteLine("BSDBEMRP <company database file> <company code> [batch parameters]")
            Return 1
        End If
        Dim oApp As New CLE__APP
        oApp.AscDir = Directory.GetCurrentDirectory()
        oApp.strDatabase = Path.GetFullPath(args(0))
        oApp.Ditta = args(1)
        ' Any arguments after the first two are joined with single spaces and turn on batch mode.
        ' For example, "a.db X1 p q" gives the parameters "p q".
        If args.Length > 2 Then
            oApp.Batch = True
            oApp.AvvioProgrammaParametri = String.Join(" ", args, 2, args.Length - 2)
        End If
        Return Esegui(oApp)
    End Function

    ''' <summary>The run of the start; returns the exit code.</summary>
    Public Function Esegui(ByVal oApp As CLE__APP) As Integer
        Dim oEnt As New CLEDBEMRP
        Try
            Dim oMenu As New CLELBMENU
            oMenu.Init(oApp)
            ' The handler is attached before Init, so events raised from Init onward are also
            ' printed.
            AddHandler oEnt.RemoteEvent, AddressOf MostraEvento
            oEnt.Init(oApp, Nothing, oMenu, "", False, "", "")
            ' Each step returns False on failure and ends the run with code 1. The alert step runs
            ' only when bGestAlert is set.
            If Not oEnt.LeggiRegistro() Then Return 1
            If oEnt.strMsgReg <> "" Then Console.WriteLine(oEnt.strMsgReg)
            Dim bRicorsione As Boolean = False
            If Not oEnt.Elabora(bRicorsione) Then Return 1
            If Not oEnt.ScriviActLog() Then Return 1
            If oEnt.bGestAlert AndAlso Not oEnt.AlertMRPEseguito() Then Return 1
            Console.WriteLine("Proposte d'ordine scritte: " & (oEnt.lContaOrList - oEnt.lOrdlistDel))
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Return 1
        Finally
            ' This runs on every exit path, including the early returns. The log path is printed
            ' only when oEnt.oApp is set.
            If oEnt.oApp IsNot Nothing Then Console.WriteLine("Log: " & oEnt.FileLog)
        End Try
    End Function

    Private Sub MostraEvento(ByVal sender As Object, ByVal e As NTSEventArgs)
        Console.WriteLine(e.Message)
    End Sub
End Module
