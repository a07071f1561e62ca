' Stand-in for MaterialDesignThemes: maps the XAML namespace URI JewelleryErp's views use.
<Assembly: System.Windows.Markup.XmlnsDefinition("http://materialdesigninxaml.net/winfx/xaml/themes", "MaterialDesignThemes.Wpf")>
