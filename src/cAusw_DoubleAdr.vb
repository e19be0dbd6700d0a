' Lists each detector number that occurs more than once in T_Melder, with its count. Handle and
' DWGName come from one row of each group as chosen by SQLite. A failed query returns Nothing.
Imports System.Data.SQLite

Public Class cAusw_DoubleAdr
    Inherits cTORTERIOAuswertung

    Public Overrides ReadOnly Property Bezeichnung As String
        Get
            Return "Doppelte Melder"
        End Get
    End Property
    Public Overrides Function GetList(db As SQLite.SQLiteConnection) As DataTable
        Dim myTable As DataTable = Nothing
        Try
            Dim Cmd As SQLiteCommand
            Cmd = New SQLiteCommand(db)
            Dim SqlStr As String = "select Meldernummer, count(meldernummer), Handle, DWGName " & vbCr & _
                "from T_Melder " & vbCr & _
                "group by Meldernummer " & vbCr & _
                "having count(meldernummer)>1"

            Cmd.CommandText = SqlStr
            Dim da As New SQLiteDataAdapter(Cmd)

            Dim ds As New DataSet
            da.Fill(ds)
            If ds.Tables.Count > 0 Then
                myTable = ds.Tables(0)
            End If

        Catch ex As Exception

        End Try
        Return myTable
    End Function
End Class
