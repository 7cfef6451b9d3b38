Option Strict On
Option Explicit On

Imports System.Net.Http
Imports System.Net.Security
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography.X509Certificates

Friend Module MiseAJour
	'================================================================
	' Mise à jour automatique du launcher
	'================================================================
	' Le launcher s'auto-met à jour : il interroge version.txt, compare la
	' version publiée avec celle embarquée, télécharge la nouvelle version,
	' vérifie sa signature Authenticode et l'éditeur du certificat, puis
	' remplace son propre exécutable.
	' Un fichier ".verrou" ouvert en exclusif (et supprimé à la fermeture)
	' garantit qu'un seul launcher du poste effectue la mise à jour.
	'----------------------------------------------------------------

	' API native de vérification de signature Authenticode.
	<DllImport("wintrust.dll", EntryPoint:="WinVerifyTrust")>
	Private Function WinVerifyTrust(ByVal hWnd As IntPtr, ByRef pgActionID As Guid, ByRef pWVTData As WINTRUST_DATA) As Integer
	End Function

	' Client HTTP unique partagé, avec un délai d'attente explicite pour
	' éviter toute attente indéfinie en cas de réseau lent ou défaillant.
	Private ReadOnly ClientHttp As New HttpClient() With {.Timeout = TimeSpan.FromMinutes(2)}

	' Adresse du serveur de mise à jour, lue une fois dans la variable
	' d'environnement IXTETIA_SERVEUR, à défaut le serveur officiel.
	Private ReadOnly AdresseServeur As String = If(Environment.GetEnvironmentVariable("IXTETIA_SERVEUR"), "https://www.ellalia.example/IxteTia/")

	' Action WINTRUST_ACTION_GENERIC_VERIFY_V2 (vérification Authenticode,
	' source : WinTrust.h).
	Private ReadOnly WINTRUST_ACTION_GENERIC_VERIFY_V2 As Guid = New Guid("00AAC56B-CD44-11d0-8CC2-00C04FC295EE")

	' Version du programme courant (lue depuis les métadonnées de l'assembly).
	Public ReadOnly Property VersionCourante As Version
		Get
			Return Reflection.Assembly.GetExecutingAssembly().GetName().Version
		End Get
	End Property

	' Version courante sous forme de texte, limitée à trois composantes.
	Public ReadOnly Property VersionCouranteTexte As String
		Get
			Return VersionCourante.ToString(3)
		End Get
	End Property

	' Chemin d'installation officiel du launcher (dossier local de l'utilisateur).
	Public Function CheminInstalle() As String
		Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
							   "Ellalia", "Launcher", "IxteTia.exe")
	End Function

	' Supprime l'ancienne version (".old") laissée par une mise à jour précédente.
	Public Sub NettoyerAncienneVersion()
		Try
			Dim cheminOld = CheminInstalle() & ".old"
			' Errors, such as the file still being in use, are ignored; the next call tries again.
			If IO.File.Exists(cheminOld) Then IO.File.Delete(cheminOld)
		Catch
		End Try
	End Sub

	' Normalise une version incomplète avant comparaison (Build ou Revision
	' absents valent -1 par convention) : sans cela, Version("2.1") est
	' inférieure à Version("2.1.0") si l'on compare les champs bruts.
	Private Function Normaliser(ByVal v As Version) As Version
		Return New Version(v.Major, v.Minor, Math.Max(v.Build, 0), Math.Max(v.Revision, 0))
	End Function

	' Vérifie l'authenticité du binaire téléchargé, par deux contrôles :
	'   1. Signature Authenticode et chaîne de certification, via WinVerifyTrust.
	'   2. Sujet du certificat signataire, qui doit désigner l'éditeur attendu.
	Private Function SignatureEllaliaValide(ByVal cheminFichier As String) As Boolean
		' --- 1. Vérification de la signature par WinVerifyTrust.
		If Not SignatureWindowsValide(cheminFichier) Then Return False

		' --- 2. Vérification du sujet du certificat.
		'     CreateFromSignedFile extrait le certificat X509 sans valider la
		'     chaîne : celle-ci a déjà été validée par WinVerifyTrust ci-dessus.
		Try
			' A file without a signature makes this throw, which yields False.
			Using cert As X509Certificate = X509Certificate.CreateFromSignedFile(cheminFichier)
				Dim subject = cert.Subject
				Return (subject.Contains("O=ELLALIA SAS", StringComparison.Ordinal) AndAlso
					subject.Contains("SERIALNUMBER=123 456 789", StringComparison.Ordinal))
			End Using
		Catch
			Return False
		End Try
	End Function

	' Lance la vérification native de signature Authenticode, sans interface
	' utilisateur et sans consultation des listes de révocation.
	Private Function SignatureWindowsValide(ByVal cheminFichier As String) As Boolean
		Dim pcheminFichier = Marshal.StringToHGlobalUni(cheminFichier)
		Dim infosFichier As New WINTRUST_FILE_INFO() With {
			.cbStruct = CUInt(Marshal.SizeOf(Of WINTRUST_FILE_INFO)()),
			.pcwszFilePath = pcheminFichier
		}
		Dim pinfosFichier = Marshal.AllocHGlobal(Marshal.SizeOf(Of WINTRUST_FILE_INFO)())
		Try
			' False, because the block is freshly allocated and holds no earlier structure to
			' destroy.
			Marshal.StructureToPtr(infosFichier, pinfosFichier, False)

			' UI choice 2 shows no dialog, union choice 1 selects pFile, and state action 0 keeps
			' no state handle, so no closing call is needed afterwards.
			Dim donneesVerification As New WINTRUST_DATA() With {
				.cbStruct = CUInt(Marshal.SizeOf(Of WINTRUST_DATA)()),
				.dwUIChoice = 2,
				.fdwRevocationChecks = 1,
				.dwUnionChoice = 1,
				.pFile = pinfosFichier,
				.dwStateAction = 0
			}

			Return WinVerifyTrust(IntPtr.Zero, WINTRUST_ACTION_GENERIC_VERIFY_V2, donneesVerification) = 0 ' Zero = S_OK = signature vérifiée
		Finally
			' Both native blocks must stay allocated until WinVerifyTrust returns. The structure
			' holds only plain fields, so FreeHGlobal alone releases it.
			Marshal.FreeHGlobal(pinfosFichier)
			Marshal.FreeHGlobal(pcheminFichier)
		End Try
	End Function

	' Met à jour le launcher installé si le serveur publie une version plus récente.
	Public Async Function MettreAJourSiNecessaire() As Task
		Try
			' Ne jamais mettre à jour si ce n'est pas une exécution officielle.
			Dim cheminExecutable = Process.GetCurrentProcess().MainModule.FileName
			Dim cheminOfficiel = CheminInstalle()
			' Both paths go through GetFullPath so differently written paths compare equal. The
			' comparison ignores case, as Windows paths do.
			If Not String.Equals(IO.Path.GetFullPath(cheminExecutable), IO.Path.GetFullPath(cheminOfficiel),
								 StringComparison.OrdinalIgnoreCase) Then Return

			' Verrouille l'exécution (un seul launcher du poste met à jour).
			Dim cheminVerrou = cheminOfficiel & ".verrou"
			Dim verrou As IO.FileStream
			Try
				' FileShare.None makes a second open fail with IOException, so only one launcher
				' proceeds. DeleteOnClose removes the lock when the Using block disposes it.
				' Nothing is written, hence the buffer size of 1.
				verrou = New IO.FileStream(cheminVerrou, IO.FileMode.OpenOrCreate, IO.FileAccess.ReadWrite,
										   IO.FileShare.None, 1, IO.FileOptions.DeleteOnClose)
			Catch ex As IO.IOException
				' Another launcher holds the lock, so this one skips the update.
				Return
			End Try

			Using verrou
				Await MettreAJour(cheminOfficiel)
			End Using
		Catch
			' En cas d'échec quelconque : on lance tout de même la version en place.
		End Try
	End Function

	Private Async Function MettreAJour(ByVal CheminExecutable As String) As Task
		' 1. Lire la dernière version sur le serveur (réponse en texte brut,
		'    contenant seulement le numéro de version).
		Dim texteServeur = Await ClientHttp.GetStringAsync(AdresseServeur & "version.txt")
		Dim versionServeur As Version = Nothing
		' Trim removes surrounding whitespace and line breaks that would make TryParse fail.
		' Unreadable text or a version not strictly newer stops here, before any download.
		If Not Version.TryParse(texteServeur.Trim(), versionServeur) OrElse
		   Normaliser(versionServeur) <= Normaliser(VersionCourante) Then
			Return
		End If

		' 2. Télécharger le nouveau launcher dans un fichier temporaire voisin :
		'    le fichier en place n'est modifié qu'après téléchargement et
		'    contrôles complets.
		Dim cheminNouveau As String = CheminExecutable & ".nouveau"
		Try
			Using reponse = Await ClientHttp.GetAsync(
				AdresseServeur & "IxteTia.exe")
				If Not reponse.IsSuccessStatusCode Then Return

				' Longueur annoncée par le serveur : détecte une réponse incomplète.
				Dim longueurAttendue = reponse.Content.Headers.ContentLength

				Dim donnees = Await reponse.Content.ReadAsByteArrayAsync()
				' Without a Content-Length header, no length check is made.
				If longueurAttendue.HasValue AndAlso donnees.Length <> longueurAttendue.Value Then Return

				IO.File.WriteAllBytes(cheminNouveau, donnees)
			End Using

			' 3. Vérifier l'authenticité du fichier téléchargé avant tout
			'    remplacement du launcher.
			If Not SignatureEllaliaValide(cheminNouveau) Then Return

			' 4. Ne valider la mise à jour que si le fichier porte une version plus récente.
			Dim versionDuFichier As Version = Nothing
			' A missing FileVersion fails TryParse. A validly signed file is still refused unless
			' its own embedded version is newer.
			If Not Version.TryParse(FileVersionInfo.GetVersionInfo(cheminNouveau).FileVersion, versionDuFichier) OrElse
			   Normaliser(versionDuFichier) <= Normaliser(VersionCourante) Then Return

			' 5. Remplacer le fichier en place : l'ancienne version est renommée
			'    ".old", puis la nouvelle version est mise à sa place. En cas
			'    d'échec, l'ancienne version est restituée.
			Dim cheminOld = CheminExecutable & ".old"
			' File.Move without overwrite throws when the destination exists, so a leftover ".old"
			' must go first.
			If IO.File.Exists(cheminOld) Then IO.File.Delete(cheminOld)

			' Windows lets a running executable be renamed, so this process's own file can move
			' aside while it keeps running.
			IO.File.Move(CheminExecutable, cheminOld)
			Try
				IO.File.Move(cheminNouveau, CheminExecutable)
			Catch
				' Échec au remplacement : restitue l'ancienne version.
				IO.File.Move(cheminOld, CheminExecutable)
				' The exception reaches the outer Catch, and the launcher keeps running the
				' restored version.
				Throw
			End Try
		Finally
			' Toujours supprimer un éventuel fichier temporaire.
			Try
				' After a successful move this file no longer exists, so deletion only happens
				' when the update was abandoned or failed.
				If IO.File.Exists(cheminNouveau) Then
					IO.File.Delete(cheminNouveau)
				End If
			Catch
			End Try
		End Try
	End Function

	'=================================================
	' Support du contrôle de signature WinVerifyTrust
	'=================================================
	<StructLayout(LayoutKind.Sequential)>
	Private Structure WINTRUST_FILE_INFO
		''' <summary>
		''' Field order must match the native structure exactly; cbStruct carries its marshaled
		''' size.
		''' </summary>
		Public cbStruct As UInt32
		Public pcwszFilePath As IntPtr

		Public hFile As IntPtr
		Public pgKnownSubject As IntPtr
	End Structure

	<StructLayout(LayoutKind.Sequential)>
	Private Structure WINTRUST_DATA
		''' <summary>
		''' Field order and widths must match the native WINTRUST_DATA layout for the call to read
		''' it correctly.
		''' </summary>
		Public cbStruct As UInt32
		Public pPolicyCallbackData As IntPtr
		Public pSIPClientData As IntPtr
		Public dwUIChoice As UInt32
		Public fdwRevocationChecks As UInt32
		Public dwUnionChoice As UInt32
		Public pFile As IntPtr
		Public dwStateAction As UInt32
		Public hWVTStateData As IntPtr
		Public pwszURLReference As IntPtr
		Public dwProvFlags As UInt32
		Public dwUIContext As UInt32
		Public pSignatureSettings As IntPtr
	End Structure

End Module
