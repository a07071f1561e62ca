' Stand-in for Xceed Extended WPF Toolkit: maps the XAML namespace URI JewelleryErp's views use.
<Assembly: System.Windows.Markup.XmlnsDefinition("http://schemas.xceed.com/wpf/xaml/toolkit", "Xceed.Wpf.Toolkit")>
