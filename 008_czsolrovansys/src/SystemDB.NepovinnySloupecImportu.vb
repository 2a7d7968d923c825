Imports CommonObjects
Imports System.Text
Partial Friend Class SystemDB
  Inherits DBBase

  Private Shared Function NactiNepovinnySloupec(NazevSloupce As String) As String
    Dim x As New StringBuilder
    ' Doubling "]" and "'" keeps the catalog and column names inside their brackets and quotes.
    x.AppendLine("IF EXISTS(SELECT 1 FROM [" & Replace(clsPripojeni.ImportExportCatalog, "]", "]]") & "].INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = 'KlientiImport' AND COLUMN_NAME = '" & Replace(NazevSloupce, "'", "''") & "')")
    x.AppendLine("BEGIN")
    ' The surrounding script must declare @SeznamSloupcu and @Select; an absent column leaves both
    ' unchanged.
    x.AppendLine("   SET @SeznamSloupcu=@SeznamSloupcu+', " & Replace(NazevSloupce, "'", "''") & "'")
    x.AppendLine("   SET @Select=@Select+', " & Replace(NazevSloupce, "'", "''") & "'")
    x.AppendLine          ("END")
    Return x.ToString
  End Function

End Class
