' Destination kinds for importer groups, with fixed, non-contiguous numbers; Link, Advert and Song
' lack a Description.
Imports System.ComponentModel


Namespace ImporterGroups
	Public Enum DestinationTypeEnum
		<Description("Basic item")>
		BasicMediaItem = 2
		Link = 3
		Advert = 4
		Song = 7
		<Description("Voice link")>
		VoiceLink = 9

		<Description("News item")>
		NewsMedia = 42
		<Description("File directory")>
		Directory = 1001
	End Enum
End Namespace
