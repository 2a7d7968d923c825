Imports cz.solrovan.common
Public Class clsOvereniUzivatele
    Public Shared Function OverUzivateleProtiDB(ByVal Login As String, ByVal Passwd As String) As Nullable(Of Short)


        ''
        ''   zvláštním způsobem se ověřuje jobworker
        ''

        If Login = "jobworker" AndAlso Passwd Is Nothing Then
            Return clsJadroISKAM.IDUzivateleJobworker
        End If


        If Login = "orders" AndAlso Passwd Is Nothing Then
            Return clsJadroISKAM.IDUzivatelOrders
        End If

        If Login = "foodout" AndAlso Passwd Is Nothing Then
            Return clsJadroISKAM.IDUzivatelFoodOut
        End If

        If Login = "accountview" AndAlso Passwd Is Nothing Then
            Return clsJadroISKAM.IDUzivatelAVT
        End If

        '
        '   na tomto účtu testujeme vzdálený server. Tento účet musí fungovat plynule,
        '   tak aby si na tomto účtu mohl programátor snadno otestovat, zda server odpovídá
        '
        If Login = "remoteadmin" Then
            If New Guid("00000000-0000-0000-0000-000000000000") = cz.solrovan.common.clsSifrovani.SHA1guid(Passwd) Then
                Return clsJadroISKAM.IDUzivatelSystem
            Else
                clsLogZabezpeceni.NovyZaznam("LOGINFAILED", Login, Nothing)
                Return Nothing
            End If
        Else


            Dim upr As SystemDB.OvereniUzivateleReturn = SystemDB.OverUzivatele(Login, Passwd)


            If Not upr.LoginNalezen Then
                '
                '   Login v DB nenalezen
                '
                'Logování není vnímáno jako chyba uživatelů, jsou takto hací
                clsLogZabezpeceni.NovyZaznam("LOGINUNKNOWN", Login, Nothing)
                Return Nothing
            Else
                If Not upr.UspesnePrihlasen Then
                    '
                    '   chybně vložené jméno, nebo heslo
                    '
                    'Logování není vnímáno jako chyba uživatelů, jsou takto hací
                    clsLogZabezpeceni.NovyZaznam("LOGINFAILED", Login, Nothing)
                    Return clsJadroISKAM.IDNeznamyUzivatel
                Else
                    If upr.Prehashovat Then
                        '
                        '   chceme překódovat heslo
                        '
                        clsJadroISKAM.GetJadro.HesloUzivateleTmp = Passwd
                        clsJadroISKAM.GetJadro.PrehashovatHeslo = True
                    End If

                    Return upr.IDUzivatele
                End If
            End If
        End If
    End Function

End Class
