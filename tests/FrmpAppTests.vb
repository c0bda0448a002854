Imports System.IO
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports Xunit

<Collection("Sandbox")>
Public Class WindowTests
    <Fact>
    Public Sub OpensWithTitleTextAndButtons()
        Using form As New FrmpApp()
            form.Show()
            Assert.Equal("Sydes Tarifs 2026 - Utilitaire  de changement de tarifs postaux", form.Text)
            ' The form fills TextBox1 at construction, before anything is clicked, so the
            ' instruction text is already there after Show.
            Assert.Contains("Actionner le bouton Appliquer", form.Controls("TextBox1").Text)
            Assert.True(form.Controls("Button1").Enabled)
            Assert.True(form.Controls("Button2").Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub QuitterEndsTheProgram()
        Using form As New FrmpApp()
            Dim reason As CloseReason = CloseReason.None
            ' Application.Run gives Button2's click a real message loop; if the click closed
            ' nothing, the test closes the form itself with UserClosing, so it fails on the assert
            ' instead of hanging.
            AddHandler form.FormClosing, Sub(s, e) reason = e.CloseReason
            AddHandler form.Shown, Sub()
                                       DirectCast(form.Controls("Button2"), Button).PerformClick()
                                       If reason = CloseReason.None Then form.Close()
                                   End Sub
            Application.Run(form)
            ' ApplicationExitCall is only the reason when the click went through Application.Exit,
            ' not through a plain Close of the form.
            Assert.Equal(CloseReason.ApplicationExitCall, reason)
        End Using
    End Sub
End Class

<Collection("Sandbox")>
Public Class SettingsTests
    <Fact>
    Public Sub ReadsTheRegistryKey()
        Sandbox.Settings()
        Using form As New FrmpApp()
            Assert.True(form.ReadSQLDatabaseParams())
            Assert.Equal("127.0.0.1," & Sandbox.Port, form.SQLSource)
            Assert.False(form.SQLTrustedCon)
            Assert.Equal("sa", form.SQLUser)
            Assert.Equal("sydes", form.SQLPassword)
            ' TimeOut_SQL is written as the string "30" but must come back as the number 30.
            Assert.Equal(30, form.timeoutSQL)
            Assert.Equal(Sandbox.ImportDir, form.dirImportReferentiel)
        End Using
    End Sub

    <Fact>
    Public Sub MissingKeyGivesError()
        ' The False argument keeps a missing key from throwing; later tests rewrite the key
        ' through Sandbox.Settings.
        Registry.LocalMachine.DeleteSubKeyTree("Software\LorriRa\Sydes ImEx", False)
        Using form As New FrmpApp()
            Assert.False(form.ReadSQLDatabaseParams())
            Assert.StartsWith("ERREUR", form.Controls("TextBox1").Text)
        End Using
    End Sub
End Class

<Collection("Sandbox")>
Public Class TarifTests
    Private Const Applied As String = "Destineo 0-35g 0.421; Destineo 35-50g 0.473; Destineo 50-100g 0.694; " &
        "Destineo Esprit Libre 0-35g 0.452; Destineo Esprit Libre 35-50g 0.508; Destineo Esprit Libre 50-100g 0.741"

    <Fact>
    Public Sub ScriptsApplyTheTariffsToSydes()
        Sandbox.Settings()
        Using form As New FrmpApp()
            form.ReadSQLDatabaseParams()
            Assert.True(form.UpdateDestineo())
            Assert.True(form.UpdateEspritLibre())
        End Using
        ' Read after the form is disposed, so the check goes through a separate connection to
        ' SYDES.
        Assert.Equal(Applied, Sandbox.Tarifs())
    End Sub

    <Fact>
    Public Sub WithoutServerAppliquerStops()
        ' FreePort returns a port with no listener, so every connection to this source is refused
        ' and the Destineo step fails first.
        Sandbox.Settings("127.0.0.1," & Sandbox.FreePort())
        Using form As New FrmpApp()
            Assert.Contains("Application tarifs Destineo impossible", Sandbox.Appliquer(form))
            Assert.True(form.Controls("Button2").Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub AppliquerRunsToTheEnd()
        Sandbox.Settings()
        Using form As New FrmpApp()
            Assert.StartsWith("Changement des tarifs terminé.", Sandbox.Appliquer(form))
            ' 100 is the bar's value at the end of a full run; Button2 is enabled again
            ' afterwards.
            Assert.Equal(100, DirectCast(form.Controls("ProgressBar1"), ProgressBar).Value)
            Assert.True(form.Controls("Button2").Enabled)
        End Using
        Assert.Equal(Applied, Sandbox.Tarifs())
        Assert.Empty(Directory.GetFiles(Sandbox.ImportDir))
    End Sub

    <Fact>
    Public Sub ImExTakingNoPackageTimesOut()
        Dim idle As String = Path.Combine(Sandbox.Root, "idle.sh")
        ' The script never looks at the import folder, so any package stays there and the wait can
        ' only time out.
        File.WriteAllText(idle, "#!/bin/sh" & vbLf & "exec sleep 600" & vbLf)
        Process.Start("chmod", "+x """ & idle & """").WaitForExit()
        Sandbox.Settings(imagePath:=idle)
        Using form As New FrmpApp()
            ' With attenteMax at 0, the ImEx wait ends at once instead of waiting out its usual
            ' limit.
            form.attenteMax = 0
            Assert.Contains("Temps d'attente ImEx ecoulé", Sandbox.Appliquer(form))
            Assert.True(form.Controls("Button2").Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub UnregisteredServiceGivesError()
        Sandbox.Settings(imagePath:=Nothing)
        Using form As New FrmpApp()
            Assert.StartsWith("ERREUR", Sandbox.Appliquer(form))
        End Using
    End Sub
End Class
