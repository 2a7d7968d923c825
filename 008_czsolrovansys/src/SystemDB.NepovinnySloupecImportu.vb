' Emits a T-SQL fragment that adds a column to dynamic column lists only if KlientiImport has that
' column.
Imports CommonObjects
Imports System.Text
Partial Friend Class SystemDB
  Inherits DBBase

  Private Shared Function NactiNepovinnySloupec(NazevSloupce As String) As String
    Dim SQL As New StringBuilder
    ' Doubling ] and ' keeps the names inside their delimiters.
    SQL.AppendLine("IF EXISTS(SELECT 1 FROM [" & Replace(clsPripojeni.ImportExportCatalog, "]", "]]") & "].INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = 'KlientiImport' AND COLUMN_NAME = '" & Replace(NazevSloupce, "'", "''") & "')")
    SQL.AppendLine("BEGIN")
    ' The enclosing batch must declare @SeznamSloupcu and @Select.
    SQL.AppendLine("   SET @SeznamSloupcu=@SeznamSloupcu+', " & Replace(NazevSloupce, "'", "''") & "'")
    SQL.AppendLine("   SET @Select=@Select+', " & Replace(NazevSloupce, "'", "''") & "'")
    SQL.AppendLine("END")
    Return SQL.ToString
  End Function

End Class
