''' <summary>
''' Values are implicit (FullItem 0, Extro 1, Hook 2), so inserting a member renumbers those
''' after it.
''' </summary>
Public Enum QuickPlayMediaModeEnum
	'Old, Ignore, new Intro & Intro mix = new Hook, new script = [mix, script (B), ignore, new intro mix = extro]
	FullItem
	Extro
	Hook
	'new script = hook, new Intro & Intro mix = new Hook, new script = [mix, script (B), ignore, new intro mix = extro]
	' The names the playout's code (007) gives these values, and the values only it uses.
	Normal = FullItem
	Play = 5
	Item = 3
	PreviewMedia = 4
End Enum
