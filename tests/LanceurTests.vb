Option Strict On
Option Explicit On

Imports Xunit

' Lance le launcher comme ses utilisateurs, dans un processus fils, face à un
' serveur de mise à jour local.
Public NotInheritable Class LanceurTests
	Implements IDisposable

	' Dossier temporaire propre au test, pris pour XDG_DATA_HOME : sous Linux,
	' CheminInstalle() se trouve alors sous ce dossier.
	Private ReadOnly DossierDonnees As String = IO.Path.Combine(IO.Path.GetTempPath(), "IxteTia-" & Guid.NewGuid().ToString("N"))
	Private ReadOnly CheminInstalle As String = IO.Path.Combine(DossierDonnees, "Ellalia", "Launcher", "IxteTia.exe")

	' Serveur de mise à jour du test, sur 127.0.0.1 et un port libre, et chemins qui lui sont demandés.
	Private ReadOnly Serveur As New Net.HttpListener()
	Private ReadOnly Demandes As New Concurrent.ConcurrentQueue(Of String)
	Private ReadOnly Fichiers As New Dictionary(Of String, Byte())
	Private ReadOnly AdresseServeur As String

	Public Sub New()
		IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(CheminInstalle))

		Dim sonde As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
		sonde.Start()
		AdresseServeur = $"http://127.0.0.1:{CType(sonde.LocalEndpoint, Net.IPEndPoint).Port}/IxteTia/"
		sonde.Stop()
		Serveur.Prefixes.Add(AdresseServeur)
		Serveur.Start()
		Task.Run(AddressOf Servir)
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		Serveur.Close()
		IO.Directory.Delete(DossierDonnees, True)
	End Sub

	' Note chaque chemin demandé et sert le fichier correspondant, jusqu'à la fermeture du serveur.
	Private Sub Servir()
		Try
			Do
				Dim contexte = Serveur.GetContext()
				Dim chemin = contexte.Request.Url.AbsolutePath
				Demandes.Enqueue(chemin)
				Dim contenu As Byte() = Nothing
				If Fichiers.TryGetValue(chemin, contenu) Then
					contexte.Response.ContentLength64 = contenu.Length
					contexte.Response.OutputStream.Write(contenu, 0, contenu.Length)
				Else
					contexte.Response.StatusCode = 404
				End If
				contexte.Response.Close()
			Loop
		Catch
			' Serveur fermé en fin de test.
		End Try
	End Sub

	' Publie une version sur le serveur ; IxteTia.exe est l'assembly des tests, non signée
	' et de version de fichier 2.0.0.0.
	Private Sub Publier(ByVal version As String)
		Fichiers("/IxteTia/version.txt") = Text.Encoding.ASCII.GetBytes(version & vbLf)
		Fichiers("/IxteTia/IxteTia.exe") = IO.File.ReadAllBytes(IO.Path.Combine(AppContext.BaseDirectory, "IxteTia.Tests.dll"))
	End Sub

	' Copie la sortie de compilation du launcher à son chemin d'installation,
	' l'apphost renommé IxteTia.exe.
	Private Sub Installer()
		Dim dossier = IO.Path.GetDirectoryName(CheminInstalle)
		For Each nom In {"IxteTia.dll", "IxteTia.runtimeconfig.json", "IxteTia.deps.json"}
			IO.File.Copy(IO.Path.Combine(AppContext.BaseDirectory, nom), IO.Path.Combine(dossier, nom))
		Next
		IO.File.Copy(IO.Path.Combine(AppContext.BaseDirectory, "IxteTia"), CheminInstalle)
	End Sub

	' Lance l'exécutable donné face au serveur du test ; il doit se terminer
	' normalement en affichant sa version.
	Private Sub Lancer(ByVal executable As String)
		Dim infos As New ProcessStartInfo(executable) With {.RedirectStandardOutput = True}
		infos.Environment("XDG_DATA_HOME") = DossierDonnees
		infos.Environment("IXTETIA_SERVEUR") = AdresseServeur
		Using processus = Process.Start(infos)
			Dim sortie = processus.StandardOutput.ReadToEnd()
			processus.WaitForExit()
			Assert.Equal(0, processus.ExitCode)
			Assert.Equal("IxteTia 1.0.0", sortie.Trim())
		End Using
	End Sub

	<Fact>
	Public Sub HorsInstallation_SupprimeAncienneVersionSansInterrogerLeServeur()
		Publier("2.0")
		IO.File.WriteAllText(CheminInstalle & ".old", "ancienne version")

		Lancer(IO.Path.Combine(AppContext.BaseDirectory, "IxteTia"))

		Assert.False(IO.File.Exists(CheminInstalle & ".old"))
		Assert.Empty(Demandes)
	End Sub

	<Fact>
	Public Sub VersionServeurEgale_NeTelechargePas()
		Publier("1.0")
		Installer()

		Lancer(CheminInstalle)

		Assert.Equal({"/IxteTia/version.txt"}, Demandes)
	End Sub

	<Fact>
	Public Sub VersionPlusRecenteNonSignee_EstRefusee()
		Publier("2.0")
		Installer()
		Dim octetsInstalles = IO.File.ReadAllBytes(CheminInstalle)

		Lancer(CheminInstalle)

		Assert.Equal({"/IxteTia/version.txt", "/IxteTia/IxteTia.exe"}, Demandes)
		Assert.Equal(octetsInstalles, IO.File.ReadAllBytes(CheminInstalle))
		Assert.False(IO.File.Exists(CheminInstalle & ".nouveau"))
		Assert.False(IO.File.Exists(CheminInstalle & ".verrou"))
	End Sub

	<Fact>
	Public Sub VerrouTenuParUnAutreLauncher_NInterrogePasLeServeur()
		Publier("2.0")
		Installer()

		Using New IO.FileStream(CheminInstalle & ".verrou", IO.FileMode.OpenOrCreate, IO.FileAccess.ReadWrite, IO.FileShare.None)
			Lancer(CheminInstalle)
		End Using

		Assert.Empty(Demandes)
	End Sub

End Class
