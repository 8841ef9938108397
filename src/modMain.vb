' Compacts a password-protected Jet database and then launches a program. A named mutex allows one
' instance, and the single argument supplies the folder, database path and password. A one-second
' timer running on a formless message loop does the work: it compacts into a temp file, backs up
' the original in the temp folder, moves the compacted file into place, then starts the program
' and exits.
Imports JRO
Imports System.Threading
Imports System.Windows.Forms

Module modMain

    Private WithEvents tmrMain As New System.Windows.Forms.Timer

    Const CPT_FILE As String = "Optimize.mdb"

    ''' <summary>
    ''' The name is shared across processes, so a second copy fails to claim it.
    ''' </summary>
    Dim _Mutex As New Mutex(False, "OptimizeDB")

    Private Declare Function Sleep Lib "kernel32" (ByVal lngMilliseconds As Integer) As Integer

    Dim sExePath As String = ""
    Dim sMDB As String = ""
    Dim sPass As String = ""

    Sub main()

        If PrevInstance() Then End

        Dim args() = System.Environment.GetCommandLineArgs()

        ' Index 0 holds this executable's path, so exactly one real argument is accepted.
        If args.Length <> 2 Then End

        ' The argument is split on "::", for example "C:\App\::C:\App\data.mdb::pw"; fewer than
        ' three parts throws here.
        sExePath = Split(args(1), "::")(0)
        sMDB = Split(args(1), "::")(1)
        sPass = Split(args(1), "::")(2)

        tmrMain.Interval = 1000
        tmrMain.Enabled = True

        ' With no form this loop never ends by itself, so the End in the tick handler exits.
        System.Windows.Forms.Application.Run()

    End Sub

    Friend Function PrevInstance() As Boolean
        ' A zero timeout returns at once, and false means another process holds the mutex.
        If Not _Mutex.WaitOne(0, False) Then Return True
        Return False
    End Function

    Private Sub tmrMain_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrMain.Tick
        
        ' Disabled first so the work runs only once.
        tmrMain.Enabled = False
        
        OptimizeMDB(sMDB, sPass)
        Sleep(1000)
        ' The folder is concatenated directly, so it must end with a path separator.
        Process.Start(sExePath & "Dr_Pro3.exe")

        End

    End Sub

    Private Function OptimizeMDB(ByVal AccessMDBFile As String,
                         ByVal Password As String,
                         Optional ByRef sOptFileName As String = "",
                         Optional ByRef sErr As String = "") As Boolean
        Dim sTmpFile As String
        Dim sTmpPath As String
        Dim oJetEngine As JRO.JetEngine
        Dim sConnectStr As String
        Dim sConnectStr_tmp As String
        Dim dtNow As DateTime


        Dim sFNDr_Pro3 As String

        sTmpPath = IO.Path.GetTempPath()

        If AccessMDBFile = Nothing Then Return False
        If Dir(AccessMDBFile) = Nothing Then Return False

        Try
            dtNow = Now
            ' The milliseconds are padded to three digits, for example 5 gives "005".
            sTmpFile = sTmpPath & dtNow.ToString("yyyyMMddHHmmss") & dtNow.Millisecond.ToString("000") & "_Optimize.mdb"

            If Dir(sTmpFile) <> "" Then Kill(sTmpFile)
            ' Apostrophes are doubled inside the quoted password value.
            Password = Replace(Password, "'", "''")
            sConnectStr = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & AccessMDBFile & ";Jet OLEDB:Database Password='" & Password & "'"
            sConnectStr_tmp = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & sTmpFile & ";Jet OLEDB:Database Password='" & Password & "'"

            oJetEngine = New JRO.JetEngine

            oJetEngine.CompactDatabase(sConnectStr, sConnectStr_tmp)

            oJetEngine = Nothing

            sFNDr_Pro3 = sTmpPath & "DrPro3_" & Format(Now, "yyyyMMddHHmmss") & ".mdb"

            sOptFileName = sFNDr_Pro3

            Dim olddatabase As New IO.FileInfo(AccessMDBFile)

            ' The original is kept as a timestamped backup whose path is returned through
            ' sOptFileName.
            olddatabase.MoveTo(sFNDr_Pro3)

            Dim newdatabase As New IO.FileInfo(sTmpFile)

            Try
                newdatabase.MoveTo(AccessMDBFile)
            Catch
                ' The original goes back to its path when the compacted file can't take it.
                olddatabase.MoveTo(AccessMDBFile)
                Throw
            End Try

            newdatabase = Nothing

        Catch ex As Exception
            ' The caller in the tick handler ignores the False result and still launches the
            ' program.
            sErr = ex.Message
            MessageBox.Show(sErr, "err", MessageBoxButtons.OK, MessageBoxIcon.Stop)
            Return False
        End Try

        Return True

    End Function

End Module
