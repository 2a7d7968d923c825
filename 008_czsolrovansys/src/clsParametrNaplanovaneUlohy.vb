' Provides one shared ModulNaplanovaneUlohy, which can only be reached through DejNaplanovaneUlohy
' because its constructor is private.
Imports System.Windows
Imports System.Data.SqlClient
Imports cz.solrovan.common

Partial Public Class clsParametr
    Inherits DataRowBasedObject


    Public Class ModulNaplanovaneUlohy
        Inherits clsViewModelBase

        Private Shared mNaplanovaneUlohy As ModulNaplanovaneUlohy

        Private Sub New()
            MyBase.New()
        End Sub

        Public Shared Function DejNaplanovaneUlohy() As ModulNaplanovaneUlohy
            ' The instance is created on the first call, and every later call returns it.
            If mNaplanovaneUlohy Is Nothing Then
                mNaplanovaneUlohy = New ModulNaplanovaneUlohy
            End If

            Return mNaplanovaneUlohy
        End Function
    End Class

End Class
