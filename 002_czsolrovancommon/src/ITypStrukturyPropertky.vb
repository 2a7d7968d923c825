' Read-only contract pairing a reflection PropertyInfo with name strings and a Predchudce link to
' another instance, forming chains.
Imports System.Reflection

Public Interface ITypStrukturyPropertky

       ReadOnly Property Nazev() As String

       ReadOnly Property JmennyProstor() As String

	ReadOnly Property JmenneProstory() As String()

	ReadOnly Property MyPropertyInfo() As PropertyInfo

	ReadOnly Property Predchudce() As ITypStrukturyPropertky

	ReadOnly Property Cesta() As String

End Interface
