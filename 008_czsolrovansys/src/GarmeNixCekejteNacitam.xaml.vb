Imports System.Windows.Controls
Imports cz.solrovan.common

''' <summary>
''' Interaction logic for GarmeNixCekejteNacitam.xaml
''' </summary>
Partial Public Class GarmeNixCekejteNacitam
    Inherits UserControl

End Class
