// Stand-in for MaterialDesignThemes written for this repository (the real package is not served
// here): maps the XAML namespace the views use onto MaterialDesignThemes.Wpf and says where the
// default templates of DialogHost and PackIcon live (Themes/Generic.xaml).
using System.Windows;
using System.Windows.Markup;

[assembly: XmlnsDefinition("http://materialdesigninxaml.net/winfx/xaml/themes", "MaterialDesignThemes.Wpf")]
[assembly: XmlnsPrefix("http://materialdesigninxaml.net/winfx/xaml/themes", "materialDesign")]
[assembly: ThemeInfo(ResourceDictionaryLocation.None, ResourceDictionaryLocation.SourceAssembly)]
