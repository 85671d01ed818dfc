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
End Enum
