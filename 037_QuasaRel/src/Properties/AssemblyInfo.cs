using System.Windows;

// Generic.xaml in this assembly holds the default templates (DefaultStyleKey overrides in UpDownControl and NumericUpDown).
[assembly: ThemeInfo(ResourceDictionaryLocation.None, ResourceDictionaryLocation.SourceAssembly)]
