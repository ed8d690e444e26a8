Imports System.IO
Imports System.Xml.Linq
Imports Microsoft.Data.Sqlite
Imports TTDataAccess.FRW.TTDataAccess

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>A fresh database from src/Database/WELNONO.sql for each test, and small readers of
''' responses.</summary>
Public MustInherit Class TestDb

    ''' <summary>
    ''' Runs before each test, so every test starts from a database rebuilt from the schema script.
    ''' </summary>
    Protected Sub New()
        ' Relative paths below, such as "Database" and "Screens", resolve against the test output
        ' directory.
        Directory.SetCurrentDirectory(AppContext.BaseDirectory)
        ' Pooled connections would keep the database file open and block the deletes.
        SqliteConnection.ClearAllPools()
        ' The wildcard also matches side files whose names start with WELNONO.db, such as
        ' WELNONO.db-wal.
        For Each f As String In Directory.GetFiles(".", "WELNONO.db*")
            File.Delete(f)
        Next
        Sql(File.ReadAllText(Path.Combine("Database", "WELNONO.sql")))
    End Sub

    Protected Shared Function Sql(ByVal text As String, ByVal ParamArray values() As Object) As DataTable
        Return DAComCon.FnQuery(Nothing, text, values)
    End Function

    Protected Shared Function Scalar(ByVal text As String, ByVal ParamArray values() As Object) As String
        Dim dt As DataTable = Sql(text, values)
        ' Returns Nothing when the query yields no rows; otherwise only the first column of the
        ' first row.
        Return If(dt.Rows.Count = 0, Nothing, CStr(dt.Rows(0)(0)))
    End Function

    ''' <summary>The text of the first element of that name in the response.</summary>
    Protected Shared Function Field(ByVal xml As String, ByVal name As String) As String
        Dim el As XElement = XDocument.Parse(xml).Descendants(name).FirstOrDefault()
        Return If(el Is Nothing, Nothing, el.Value)
    End Function

    Protected Shared Function MsgIds(ByVal xml As String) As String()
        ' Collects every MSGID element in document order, giving an empty array when there are
        ' none.
        Return XDocument.Parse(xml).Descendants("MSGID").Select(Function(e) e.Value).ToArray()
    End Function

    Protected Shared Function ScreenFile(ByVal name As String) As String
        Return File.ReadAllText(Path.Combine("Screens", name))
    End Function

End Class
