Option Strict On
Option Explicit On

Friend Module Programme
	'================================================================
	' Démarrage du launcher
	'================================================================
	' Nettoie l'ancienne version, applique une éventuelle mise à jour,
	' puis continue avec la version en place.
	'----------------------------------------------------------------

	Public Sub Main()
		NettoyerAncienneVersion()
		' Quoi que fasse la mise à jour, le launcher continue avec la version en place.
		MettreAJourSiNecessaire().Wait()
		Console.WriteLine("IxteTia " & VersionCouranteTexte)
	End Sub

End Module
