' Holds the nested ModulBanka as one lazily created instance, with three Boolean settings exposed
' as ParamObj objects.
Imports System.Windows
Imports System.Data.SqlClient
Imports cz.solrovan.common

Partial Public Class clsParametr
    Inherits DataRowBasedObject

    Public Class ModulBanka
        Inherits clsViewModelBase

        Private Shared mBanka As ModulBanka

        Private Sub New()
            MyBase.New()
        End Sub

        Public Shared Function DejBanka() As ModulBanka
            ' The constructor is private, so this is the only way to get an instance. The first
            ' call creates it, and every later call returns that same object.
            If mBanka Is Nothing Then
                mBanka = New ModulBanka
            End If

            Return mBanka
        End Function

        Public ReadOnly Property ParovatDleVS As ParamObj(Of Boolean)
            Get
                ' A Static local is built on the first read only, so all callers of the single
                ' instance share this one ParamObj.
                Static aParam As New ParamObj(Of Boolean)(1, 3764, 3764, False)
                Return aParam
            End Get
        End Property
        Public ReadOnly Property PouzvatMulticash As ParamObj(Of Boolean)
            Get
                Static aParam As New ParamObj(Of Boolean)(83, 4528, 0, False)
                Return aParam
            End Get
        End Property
        Public ReadOnly Property UhraditCeleNesplatnePoParovani As ParamObj(Of Boolean)
            Get
                Static aParam As New ParamObj(Of Boolean)(229, 0, 0, False)
                Return aParam
            End Get
        End Property
    End Class
End Class
