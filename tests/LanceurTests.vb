Option Strict On
Option Explicit On

Imports Xunit

' Lance le launcher comme ses utilisateurs, dans un processus fils.
Public NotInheritable Class LanceurTests
	Implements IDisposable

	' Dossier temporaire propre au test, pris pour XDG_DATA_HOME : sous Linux,
	' CheminInstalle() se trouve alors sous ce dossier.
	Private ReadOnly DossierDonnees As String = IO.Path.Combine(IO.Path.GetTempPath(), "IxteTia-" & Guid.NewGuid().ToString("N"))
	Private ReadOnly CheminInstalle As String = IO.Path.Combine(DossierDonnees, "Ellalia", "Launcher", "IxteTia.exe")

	Public Sub New()
		IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(CheminInstalle))
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		IO.Directory.Delete(DossierDonnees, True)
	End Sub

	' Lance l'exécutable donné ; il doit se terminer normalement en affichant sa version.
	Private Sub Lancer(ByVal executable As String)
		Dim infos As New ProcessStartInfo(executable) With {.RedirectStandardOutput = True}
		infos.Environment("XDG_DATA_HOME") = DossierDonnees
		Using processus = Process.Start(infos)
			Dim sortie = processus.StandardOutput.ReadToEnd()
			processus.WaitForExit()
			Assert.Equal(0, processus.ExitCode)
			Assert.Equal("IxteTia 1.0.0", sortie.Trim())
		End Using
	End Sub

	<Fact>
	Public Sub HorsInstallation_SupprimeAncienneVersionEtAfficheVersion()
		IO.File.WriteAllText(CheminInstalle & ".old", "ancienne version")

		Lancer(IO.Path.Combine(AppContext.BaseDirectory, "IxteTia"))

		Assert.False(IO.File.Exists(CheminInstalle & ".old"))
	End Sub

End Class
