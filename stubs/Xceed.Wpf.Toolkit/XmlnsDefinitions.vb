' Stand-in for the Xceed WPF Toolkit, which no package registry serves: the XAML namespace that
' 004_CyteVik's pages use (xmlns:xctk) maps to the stand-in controls.
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("http://schemas.xceed.com/wpf/xaml/toolkit", "Xceed.Wpf.Toolkit")>
<Assembly: XmlnsPrefix("http://schemas.xceed.com/wpf/xaml/toolkit", "xctk")>
