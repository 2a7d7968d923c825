' Loads five tables through clsSQLDatabase.TableFromXML and installs each one as the shared table
' of its TableBasedCollection, keyed by Integer for clsKlient, clsAdresa and clsObec and by Short
' for clsStat and clsUzivatel.
Imports cz.solrovan.common

Friend Class InitCollection

    Friend Shared Sub InitCollections()

        Dim dbsource As String = ""

        TableBasedCollection(Of clsKlient, Integer).SetSharedTable(clsSQLDatabase.TableFromXML(dbsource, "Klienti"))
        TableBasedCollection(Of clsAdresa, Integer).SetSharedTable(clsSQLDatabase.TableFromXML(dbsource, "Adresy"))
        TableBasedCollection(Of clsObec, Integer).SetSharedTable(clsSQLDatabase.TableFromXML(dbsource, "Obce"))
        TableBasedCollection(Of clsStat, Short).SetSharedTable(clsSQLDatabase.TableFromXML(dbsource, "Staty"))
        TableBasedCollection(Of clsUzivatel, Short).SetSharedTable(clsSQLDatabase.TableFromXML(dbsource, "Uzivatele"))

    End Sub

End Class
