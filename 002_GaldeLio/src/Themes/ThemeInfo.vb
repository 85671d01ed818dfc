' The theme dictionary (Themes/Generic.xaml) of this assembly holds the resources its windows share.
<Assembly: ThemeInfo(ResourceDictionaryLocation.None, ResourceDictionaryLocation.SourceAssembly)>
