' Defines a DataGridRow style whose event setter handles row double-clicks. A row bound to a
' DataRowBasedObject runs the ZobrazCommand of the URL that its type info builds for it. A row
' bound to a DataRowView instead runs an Action(Of DataRow) stored in its table's
' ExtendedProperties under RowDoubleClickCommand. Exceptions are logged and not rethrown.
Imports System.Windows
Imports System.Windows.Controls
Imports cz.solrovan.utils

''' <summary>
''' Styl, který zajišťuje otevření skříně při dvojkliku myši na ŘÁDEK v datagridu
''' </summary>
''' <remarks>Odstraňovat duplikátní sloupce a nastavovat klic v QuickSeach namespaceGridu nebude už potřeba</remarks>
Public Class RowDoubleClickStyle
    Inherits System.Windows.Style

    Public Sub New()
        MyBase.New(GetType(DataGridRow), Nothing)
        ' The handler is shared, so one delegate serves every row the style is applied to.
        Dim setter As New EventSetter(DataGridRow.MouseDoubleClickEvent, New System.Windows.Input.MouseButtonEventHandler(AddressOf resultDataGrid_MouseDoubleClick))
        Setters.Add(setter)
    End Sub

    Private Shared Sub resultDataGrid_MouseDoubleClick(ByVal sender As Object, ByVal e As Input.MouseButtonEventArgs)

        Try

            If sender Is Nothing Then Exit Sub
            Dim curDataGridRow As DataGridRow = TryCast(sender, DataGridRow)
            If curDataGridRow Is Nothing Then Exit Sub
            Dim rowObject = TryCast(curDataGridRow.Item, common.DataRowBasedObject)
            If rowObject Is Nothing Then
                Dim drView As DataRowView = TryCast(curDataGridRow.Item, DataRowView)
                If drView Is Nothing Then Exit Sub
                ' If the table has no RowDoubleClickCommand entry, the double-click does nothing.
                If Not drView.Row.Table.ExtendedProperties.ContainsKey("RowDoubleClickCommand") Then Exit Sub
                Dim myAction As Action(Of DataRow) = CType(drView.Row.Table.ExtendedProperties("RowDoubleClickCommand"), Action(Of DataRow))
                myAction.Invoke(drView.Row)
                Exit Sub
            End If

            Dim ti As common.clsTypeInfo = common.clsTypeInfo.GetTypeInfo(rowObject.GetType)
            If Not ti.DejURL Is Nothing Then
                Dim myCommand As Input.ICommand = ti.DejURL(rowObject).ZobrazCommand
                ' The command runs only if it exists and reports that it can execute; Nothing is
                ' passed as the parameter to both calls.
                If Not myCommand Is Nothing AndAlso myCommand.CanExecute(Nothing) Then
                    myCommand.Execute(Nothing)
                End If
            End If
            ti = Nothing
        Catch ex As Exception
            common.clsLogError.LogError(ex, "Dál nevyhazuji, zas tak podstatné to není")
        End Try

    End Sub
End Class
