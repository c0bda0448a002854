Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.ServiceProcess
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The tests' own registry folder (MONO_REGISTRY_PATH), import folder and SYDES file, with the SQL
' Server stand-in started on a free port of 127.0.0.1 and stopped after the tests.
<CollectionDefinition("Sandbox")>
Public Class Sandbox
    Implements ICollectionFixture(Of Sandbox), IDisposable

    ''' <summary>
    ''' The process id in the folder name keeps separate test runs on one machine from sharing
    ''' files.
    ''' </summary>
    Public Shared ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "SydesTarif.Tests." & Process.GetCurrentProcess().Id)
    Public Shared ReadOnly ImportDir As String = Path.Combine(Root, "import")
    ''' <summary>
    ''' Chosen once per run and shared by New, Settings and Tarifs, so the server and every
    ''' connection use the same port.
    ''' </summary>
    Public Shared ReadOnly Port As Integer = FreePort()
    Private ReadOnly sqlServer As Process

    Public Sub New()
        Directory.CreateDirectory(ImportDir)
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Root, "registry"))
        Dim server As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll")
        sqlServer = Process.Start("dotnet", """" & server & """ " & Port & " """ & Path.Combine(Root, "SYDES.db") & """")
        ' Polls up to 100 times at 100 ms, about 10 seconds, until the server accepts a
        ' connection; if it never does, the loop just ends and the tests fail on connect.
        For i As Integer = 1 To 100
            Try
                Using probe As New TcpClient("127.0.0.1", Port)
                End Using
                Exit For
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    Public Shared Function FreePort() As Integer
        ' Port 0 lets the system pick a free port; the listener stops at once so the caller can
        ' bind that port.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function

    ' Writes the program's settings, pointing it at the stand-ins, and registers the service
    ' "Sydes ImEx" with imagePath (none when Nothing), after stopping the one that ran.
    Public Shared Sub Settings(Optional ByVal source As String = Nothing, Optional ByVal imagePath As String = "ImEx.exe")
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey("Software\LorriRa\Sydes ImEx")
            key.SetValue("SQLSource", If(source, "127.0.0.1," & Port))
            key.SetValue("SQLTrustedCon", "False")
            key.SetValue("SQLUser", "sa")
            key.SetValue("SQLPassword", "sydes")
            key.SetValue("TimeOut_SQL", "30")
            key.SetValue("DirImportReferentiel", ImportDir)
        End Using
        ' Stops the ImEx of the previous test before its packages are deleted, so it cannot still
        ' be reading one.
        StopService()
        For Each package As String In Directory.GetFiles(ImportDir)
            File.Delete(package)
        Next
        ' Leaving ImagePath unset leaves the service unregistered, which the test for an
        ' unregistered service relies on.
        If imagePath IsNot Nothing Then
            Using key As RegistryKey = Registry.LocalMachine.CreateSubKey("SYSTEM\CurrentControlSet\Services\Sydes ImEx")
                key.SetValue("ImagePath", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, imagePath))
            End Using
        End If
    End Sub

    Private Shared Sub StopService()
        Try
            Call New ServiceController("Sydes ImEx").Stop()
        Catch ex As InvalidOperationException
        End Try
        ' False keeps a missing key from throwing, so the first call, before any service was
        ' registered, still works.
        Registry.LocalMachine.DeleteSubKeyTree("SYSTEM\CurrentControlSet\Services\Sydes ImEx", False)
    End Sub

    ' Clicks Appliquer on the shown form and pumps its messages until the text tells how it ended.
    Public Shared Function Appliquer(ByVal form As FrmpApp) As String
        form.Show()
        DirectCast(form.Controls("Button1"), Button).PerformClick()
        Dim limit As Date = Now.AddSeconds(60)
        ' DoEvents lets the form's queued work run on this thread; after 60 seconds the loop
        ' stops, and the text is returned even if processing has not finished.
        While form.Controls("TextBox1").Text.StartsWith(" - Traitement") AndAlso Now < limit
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        End While
        Return form.Controls("TextBox1").Text
    End Function

    ' The tariffs held in SYDES, read back through SqlClient.
    Public Shared Function Tarifs() As String
        Dim rows As New List(Of String)
        Using conn As New SqlConnection("Data Source=127.0.0.1," & Port & ";Initial Catalog=SYDES; User ID=sa; Password=sydes"),
              cmd As New SqlCommand("SELECT Produit, Tranche, Prix FROM Tarifs ORDER BY Produit, Tranche", conn)
            conn.Open()
            Using reader As SqlDataReader = cmd.ExecuteReader()
                While reader.Read()
                    ' The & operator joins the three values, which arrive as text, into one
                    ' string.
                    rows.Add(reader(0) & " " & reader(1) & " " & reader(2))
                End While
            End Using
        End Using
        Return String.Join("; ", rows)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stops ImEx before the server is killed and Root deleted; Root holds the registry, the
        ' import folder and the SYDES file.
        StopService()
        sqlServer.Kill()
        Directory.Delete(Root, True)
    End Sub
End Class
