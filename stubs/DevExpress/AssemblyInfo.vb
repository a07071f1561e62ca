' Stand-in for DevExpress WPF: maps the core XAML namespace URI JewelleryErp's views use.
<Assembly: System.Windows.Markup.XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/core", "DevExpress.Xpf.Core")>
