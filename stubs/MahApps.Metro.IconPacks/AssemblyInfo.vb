' Stand-in for MahApps.Metro.IconPacks (Material): maps the XAML namespace URIs JewelleryErp's views use.
' The views also reach PackIconMaterial through MahApps.Metro's controls URI (RegisterTransferView.xaml).
<Assembly: XmlnsDefinition("http://metro.mahapps.com/winfx/xaml/iconpacks", "MahApps.Metro.IconPacks")>
<Assembly: XmlnsDefinition("http://metro.mahapps.com/winfx/xaml/controls", "MahApps.Metro.IconPacks")>
