' Base class for reports that return a named DataTable from an SQLite connection.
Imports System.Data.SQLite

Public MustInherit Class cTORTERIOAuswertung


    Public MustOverride ReadOnly Property Bezeichnung As String
    Public MustOverride Function GetList(ByVal db As SQLite.SQLiteConnection) As DataTable


End Class
