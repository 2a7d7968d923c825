' Provides one shared ModulPrehledy, which DejPrehledy creates on its first call and returns on
' every later call. The private constructor blocks any other instance.
Imports System.Windows
Imports System.Data.SqlClient
Imports cz.solrovan.common

Partial Public Class clsParametr
    Inherits DataRowBasedObject

    Public Class ModulPrehledy
        Inherits clsViewModelBase

        Private Shared mPrehledy As ModulPrehledy

        Private Sub New()
            MyBase.New()
        End Sub

        Public Shared Function DejPrehledy() As ModulPrehledy
            If mPrehledy Is Nothing Then
                mPrehledy = New ModulPrehledy
            End If

            Return mPrehledy
        End Function
    End Class
End Class
