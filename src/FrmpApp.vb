' Updates tariff data for a SQL Server catalog and hands a resource archive to a Windows service.
' Clicking Button1 runs the steps in order: ReadSQLDatabaseParams fills the connection fields from
' the registry, and the two update functions then run embedded SQL scripts with those fields.
' RessourcesPostales writes an embedded archive into the import folder, restarts the service and
' starts Timer1. Timer1_Tick then polls until that archive disappears or attenteMax runs out.
' Every failure is shown in TextBox1 and re-enables Button2, which closes the application.
Imports Microsoft.Win32
Imports System.IO
Imports System.Data.SqlClient
Imports System.ServiceProcess
Imports System.Windows.Forms


Public Class FrmpApp
    ''' <summary>
    ''' These connection fields stay empty until ReadSQLDatabaseParams runs, so both update
    ''' functions depend on it having run first.
    ''' </summary>
    Public SQLSource As String
    Public SQLUser As String
    Public SQLPassword As String
    Public SQLTrustedCon As Boolean
    ''' <summary>
    ''' The folder that receives the archive and that Timer1_Tick polls.
    ''' </summary>
    Public dirImportReferentiel As String
    ''' <summary>
    ''' Command timeout in seconds, which defaults to 3600 when the registry value is missing.
    ''' </summary>
    Public timeoutSQL As Integer
    ''' <summary>
    ''' Milliseconds counted by Timer1_Tick since the service restart.
    ''' </summary>
    Public tempEcoule As Integer
    ''' <summary>
    ''' 120000 ms is two minutes. It limits each service status wait and also the total polling
    ''' time.
    ''' </summary>
    Public attenteMax As Integer = 120000

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' Button1 is never re-enabled, so the update runs at most once per launch. Button2 is
        ' enabled again on any error, completion or timeout.
        Button1.Enabled = False
        Button2.Enabled = False
        ' Progress goes 10 here, plus 10 twice in ReadSQLDatabaseParams, plus 10 four times in
        ' RessourcesPostales, reaching 70 on success, then plus 1 per tick up to 100.
        ProgressBar1.Value = 10
        TextBox1.Text = " - Traitement en cours, patientez SVP ... " & vbNewLine
        ' All work runs on the UI thread, so DoEvents is what lets the form repaint between steps.
        Application.DoEvents()

        If ReadSQLDatabaseParams() Then

            ' The return value is ignored because RessourcesPostales reports its own outcome in
            ' TextBox1 and re-enables Button2 itself.
            Call RessourcesPostales()

        Else
            Button2.Enabled = True
        End If

    End Sub


    ''' <summary>
    ''' Returns True only if the script yields at least one row, so a script that runs but returns
    ''' no rows counts as failure. Exceptions are written to TextBox1 and give False.
    ''' </summary>
    Public Function UpdateDestineo() As Boolean
        Dim myconn As New SqlConnection
        Dim myproc As String = My.Resources.Resource1.Admin_Proc_Add_Destineo
        Dim result As Boolean = False
        Dim myReader As SqlDataReader
        Dim myCommand As New SqlCommand()

        ' For example, source SRV1 with trusted connection on gives "Data Source=SRV1;Initial
        ' Catalog=SYDES; Integrated Security=True".
        myconn.ConnectionString = "Data Source=" + SQLSource + ";Initial Catalog=SYDES; "
        If SQLTrustedCon = True Then
            myconn.ConnectionString += "Integrated Security=True"
        Else
            myconn.ConnectionString += "User ID=" + SQLUser + "; Password=" + SQLPassword
        End If

        myCommand.CommandType = CommandType.Text
        myCommand.CommandText = myproc
        myCommand.Connection = myconn
        myCommand.CommandTimeout = timeoutSQL

        Try
            myCommand.Connection.Open()
            myReader = myCommand.ExecuteReader()

            If myReader.Read() Then
                result = True
            End If

        Catch ex As Exception
            TextBox1.Text = "ERREUR " & vbNewLine & ex.Message & vbNewLine & "Contacter le SAV."
        Finally
            myCommand.Connection.Close()
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Follows the same pattern as UpdateDestineo with a different embedded script, and is called
    ''' only after that one succeeds.
    ''' </summary>
    Public Function UpdateEspritLibre() As Boolean
        Dim myconn As New SqlConnection
        Dim myproc As String = My.Resources.Resource1.MigrationDestineoEspritLibre
        Dim result As Boolean = False
        Dim myReader As SqlDataReader
        Dim myCommand As New SqlCommand()

        myconn.ConnectionString = "Data Source=" + SQLSource + ";Initial Catalog=SYDES; "
        If SQLTrustedCon = True Then
            myconn.ConnectionString += "Integrated Security=True"
        Else
            myconn.ConnectionString += "User ID=" + SQLUser + "; Password=" + SQLPassword
        End If

        myCommand.CommandType = CommandType.Text
        myCommand.CommandText = myproc
        myCommand.Connection = myconn
        myCommand.CommandTimeout = timeoutSQL

        Try
            myCommand.Connection.Open()
            myReader = myCommand.ExecuteReader()

            If myReader.Read() Then
                result = True
            End If

        Catch ex As Exception
            TextBox1.Text = "ERREUR " & vbNewLine & ex.Message & vbNewLine & "Contacter le SAV."
        Finally
            myCommand.Connection.Close()
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Returns False after any failure, such as a missing key (OpenSubKey returns Nothing, so
    ''' GetValue throws) or refused write access.
    ''' </summary>
    Public Function ReadSQLDatabaseParams() As Boolean
        Dim result As Boolean = True
        Dim myParams As RegistryKey

        Try
            myParams = Registry.LocalMachine.OpenSubKey("Software\LorriRa\Sydes ImEx", True)
            ' Convert.ToBoolean accepts only text like "True" or "False"; any other text throws
            ' and lands in the Catch.
            SQLTrustedCon = Convert.ToBoolean(myParams.GetValue("SQLTrustedCon", "True"))
            SQLSource = myParams.GetValue("SQLSource", "")
            dirImportReferentiel = myParams.GetValue("DirImportReferentiel", "")
            ProgressBar1.Value += 10
            Application.DoEvents()

            ' When the connection is trusted, user and password are not read and keep their
            ' previous values.
            If False = SQLTrustedCon Then
                SQLUser = myParams.GetValue("SQLUser", "sa")
                SQLPassword = myParams.GetValue("SQLPassword", "<SQL_PASSWORD>")
            End If

            timeoutSQL = Convert.ToInt32(myParams.GetValue("TimeOut_SQL", "3600"))
            myParams.Close()

        Catch ex As Exception
            TextBox1.Text = "ERREUR " & vbNewLine & ex.Message & vbNewLine & "Contacter le SAV."
            result = False
        End Try

        ' This also runs after the Catch, so progress advances even when reading fails.
        ProgressBar1.Value += 10
        Application.DoEvents()

        Return result
    End Function

    ''' <summary>
    ''' Returns True only once Timer1 is running; the final success message comes later from
    ''' Timer1_Tick. The scripts must both succeed before the archive is written and the service is
    ''' restarted.
    ''' </summary>
    Private Function RessourcesPostales() As Boolean
        Dim mybdata As Byte()
        Dim finish As Boolean = False
        mybdata = My.Resources.Resource1.ressourcesWT_D

        Try

            If (Not UpdateDestineo()) Then
                TextBox1.Text = "ERREUR " & vbNewLine & "Application tarifs Destineo impossible" & vbNewLine & "Contacter le SAV."
                Application.DoEvents()
                Button2.Enabled = True
                Timer1.Enabled = False
                Return False
            End If

            If (Not UpdateEspritLibre()) Then
                TextBox1.Text = "ERREUR " & vbNewLine & "Application tarifs Esprit Libre" & vbNewLine & "Contacter le SAV."
                Application.DoEvents()
                Button2.Enabled = True
                Timer1.Enabled = False
                Return False
            End If

            Dim count As Integer = mybdata.Length
            ' File.Create overwrites any archive already in the folder. An empty resource gives an
            ' empty file because the loop from 0 to -1 never runs.
            Using mystream As FileStream = File.Create(dirImportReferentiel & "\ressourcesWT_D.zip")
                Dim i As Long

                For i = 0 To count - 1
                    mystream.WriteByte(mybdata(i))
                Next
            End Using

            ProgressBar1.Value += 10
            Application.DoEvents()

            ' If no service has this name, reading Status throws and the Catch reports it.
            Dim mysc As New ServiceController("Sydes ImEx")

            mysc.Refresh()

            ' Stop is sent only to a running service. Each wait gives up after attenteMax
            ' milliseconds with a TimeoutException.
            If mysc.Status = ServiceControllerStatus.Running Then
                mysc.Stop()
            End If

            ProgressBar1.Value += 10
            Application.DoEvents()

            ' Refresh reloads the status before waiting. If the service was already stopped, the
            ' wait returns at once.
            mysc.Refresh()
            mysc.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromMilliseconds(attenteMax))

            ProgressBar1.Value += 10
            Application.DoEvents()

            mysc.Start()

            mysc.Refresh()
            mysc.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromMilliseconds(attenteMax))

            ProgressBar1.Value += 10
            Application.DoEvents()

            ' Resetting the counter gives each run the full attenteMax budget.
            tempEcoule = 0
            Timer1.Enabled = True

            finish = True

        Catch ex As Exception
            TextBox1.Text = "ERREUR " & vbNewLine & ex.Message & vbNewLine & "Contacter le SAV."
            Button2.Enabled = True

        End Try

        Return finish

    End Function


    ''' <summary>
    ''' Completion is inferred only from the archive no longer existing in the folder.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        If Not File.Exists(dirImportReferentiel & "\ressourcesWT_D.zip") Then
            ProgressBar1.Value = 95
            Application.DoEvents()
            Application.DoEvents()
            ProgressBar1.Value = 100
            Application.DoEvents()
            TextBox1.Text = "Changement des tarifs terminé. " & vbNewLine
            Button2.Enabled = True
            Application.DoEvents()
            Timer1.Enabled = False
            Return
        Else
            ' For example, with an Interval of 1000 ms the timeout fires on the 121st tick,
            ' because 121000 exceeds 120000.
            tempEcoule += Timer1.Interval
            If ProgressBar1.Value < 100 Then
                ProgressBar1.Value += 1
            End If
            Application.DoEvents()

            If (tempEcoule > attenteMax) Then
                Timer1.Enabled = False
                Button2.Enabled = True
                TextBox1.Text = "ERREUR " & vbNewLine & "Temps d'attente ImEx ecoulé" & vbNewLine & "Contacter le SAV."
                Return
            End If

        End If

    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        ' Ends the whole application, not just this form.
        Application.Exit()
    End Sub

    Private Sub FrmpApp_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The division yields a Double that is rounded into Left. For example, a working width of
        ' 1920 and a form width of 500 give 710.
        Me.Left = (Screen.PrimaryScreen.WorkingArea.Width - Me.Width) / 2
        Me.Top = (Screen.PrimaryScreen.WorkingArea.Height - Me.Height) / 2

    End Sub

End Class
